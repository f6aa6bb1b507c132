' Connects the webshop to the Klarna payment library for four Nordic countries. It decides from
' the Klarna settings and LanguageId whether Klarna applies, builds logo and terms links, works
' out monthly and part-payment costs from per-country pclass files, looks up an address and
' reserves an order's amount. Each Klarna call makes its own API object and configures it with
' that country's currency, language, number encoding, server and pclass file before using it.
' Settings and the chosen country are cached in the instance, and the country stays fixed once a
' read finds one, so LanguageId should be set before that. Failures are rethrown with a step
' number.
Imports System.Web
Imports Klarna.Core

Namespace Handlers.Webshop.Payment
''' <summary>
''' All state is held in instance fields, not Shared ones, so each new instance starts again from
''' the settings with an empty country and part-payment cache.
''' </summary>
Public Class Klarna
    ''' <summary>
    ''' Carries a price and its currency into and out of GetMonthlyLowest; a result Price of -1
    ''' means no monthly cost can be offered, and then Currency is left unset.
    ''' </summary>
    Protected Friend Structure DataGetMonthlyLowest
        Public Property Price As Double
        Public Property Currency As String
    End Structure

    ''' <summary>
    ''' Each member picks one image path in GetLogoLink; a value outside these six adds no path, so
    ''' the link then has only the country folder and the query string.
    ''' </summary>
    Protected Friend Enum tLogo
        ProductBlue
        ProductWhite
        CheckoutInvoiceBlue
        CheckoutInvoiceGrey
        CheckoutAccountBlue
        CheckoutAccountGrey
    End Enum

    ''' <summary>
    ''' Chooses between the invoice link, which carries a fee, and the account link in GetTermsLink.
    ''' </summary>
    Protected Friend Enum tTerms
        Invoice
        Account
    End Enum

    ''' <summary>
    ''' One entry per usable pclass in GetPartpaymentList; Country holds the name of the library's
    ''' country value, and Currency follows that country, not the webshop's own currency.
    ''' </summary>
    Protected Friend Structure tPartPayment
        Property PClassID As Integer
        Property Country As String
        Property Description As String
        Property MonthlyPayment As Double
        Property Currency As String
    End Structure

    ''' <summary>
    ''' None is the zero value, and UseCountry relies on that: a cached value still at None counts
    ''' as not yet worked out.
    ''' </summary>
    Protected Enum tUseCountry
        None
        Sweden
        Norway
        Finland
        Denmark
    End Enum

#Region "Declarations"
    ''' <summary>
    ''' Created on first read of KlarnaSettings with its parameterless constructor.
    ''' </summary>
    Private _KlarnaSettings As DataTypes.Webshop.PaymenttypesCustomer.Settings.Klarna = Nothing
    ''' <summary>
    ''' Cache for UseCountry; only a result other than None is kept between reads.
    ''' </summary>
    Private _UseCountry As tUseCountry = tUseCountry.None
    Private _SettingsWebshop As DataTypes.Webshop.Settings = Nothing
    ''' <summary>
    ''' Holds the message of the last ReserveAmount call that threw; nothing in this class clears
    ''' it, so it can still hold an older message.
    ''' </summary>
    Private _KlarnaError As String = ""
    ''' <summary>
    ''' Read by UseCountry to pick the country and by GetPartpaymentList to pick the language of its
    ''' texts.
    ''' </summary>
    Private _LanguageId As Integer
    Private _IsMobile As Boolean = False
    ''' <summary>
    ''' Part-payment list from the last GetPartpaymentList build, kept together with the CountryId
    ''' and PriceTotal it was built for in the two fields below; PriceTotal is stored as passed,
    ''' before any currency conversion.
    ''' </summary>
    Private _PartPaymentList As List(Of tPartPayment) = Nothing
    Private _PartPaymentCountryId As Integer
    Private _PartPaymentPriceTotal As Double
#End Region


#Region "Initialize"
#End Region

#Region "Properties"
    Protected ReadOnly Property KlarnaSettings As DataTypes.Webshop.PaymenttypesCustomer.Settings.Klarna
        Get
            ' Every read returns a settings object, never Nothing, so callers can test Eid and Key
            ' on it directly.
            If _KlarnaSettings Is Nothing Then
                _KlarnaSettings = New DataTypes.Webshop.PaymenttypesCustomer.Settings.Klarna
            End If
            Return _KlarnaSettings
        End Get
    End Property

    ''' <summary>
    ''' Check to see which country to use based on EID, KEY, LanguageId and Acceptable countries
    ''' </summary>
    ''' <returns></returns>
    Protected ReadOnly Property UseCountry As tUseCountry
        Get
            ' Comparing an enum with Nothing tests for its zero value, None, so the lookup runs
            ' again on every read until it finds a country; after that the result is kept even if
            ' LanguageId or the settings change.
            If _UseCountry = Nothing Then
                ' Without both Eid and Key no country is used, whatever LanguageId says, and every
                ' method that checks UseCountry then returns its empty result.
                If KlarnaSettings.Eid.Length = 0 Or KlarnaSettings.Key.Length = 0 Then
                    _UseCountry = tUseCountry.None
                Else
                    ' Each LanguageId from 1 to 4 is matched to one country id that must appear in
                    ' the semicolon-separated Countries setting; LanguageId 2 with Countries
                    ' "43;34" finds 34 and gives Norway, while LanguageId 5 gives None. Every
                    ' entry is converted with CInt, so the setting must hold only whole numbers.
                    Select Case _LanguageId 'In Webshop, LanguageId = CountryId
                        Case 1
                            ' Case 1 needs id 43 and gives Sweden, the same id that
                            ' GetPartpaymentList and CreateReservation configure as Sweden.
                            If KlarnaSettings.Countries.Split(";").ToList.Exists(Function(n) CInt(n) = 43) = True Then
                                _UseCountry = tUseCountry.Sweden
                            Else
                                _UseCountry = tUseCountry.None
                            End If
                        Case 2 'Norway
                            If KlarnaSettings.Countries.Split(";").ToList.Exists(Function(n) CInt(n) = 34) = True Then
                                _UseCountry = tUseCountry.Norway
                            Else
                                _UseCountry = tUseCountry.None
                            End If
                        Case 3 'Denmark
                            If KlarnaSettings.Countries.Split(";").ToList.Exists(Function(n) CInt(n) = 13) = True Then
                                _UseCountry = tUseCountry.Denmark
                            Else
                                _UseCountry = tUseCountry.None
                            End If
                        Case 4 'Finland
                            If KlarnaSettings.Countries.Split(";").ToList.Exists(Function(n) CInt(n) = 15) = True Then
                                _UseCountry = tUseCountry.Finland
                            Else
                                _UseCountry = tUseCountry.None
                            End If
                        Case Else
                            _UseCountry = tUseCountry.None
                    End Select
                End If
            End If
            Return _UseCountry
        End Get
    End Property

    ''' <summary>
    ''' Built on first read with the constructor argument True; its Currency_Standard is the
    ''' currency that GetPartpaymentList and CreateReservation convert prices from.
    ''' </summary>
    Protected ReadOnly Property SettingsWebshop As DataTypes.Webshop.Settings
        Get
            If _SettingsWebshop Is Nothing Then
                _SettingsWebshop = New DataTypes.Webshop.Settings(True)
            End If
            Return _SettingsWebshop
        End Get
    End Property

    ''' <summary>
    ''' Filled only when ReserveAmount throws inside CreateReservation, which then returns False;
    ''' callers read it after that False.
    ''' </summary>
    Public ReadOnly Property KlarnaError As String
        Get
            Return _KlarnaError
        End Get
    End Property

    'LanguageId of webshop is actually countryId
    Public Property LanguageId As Integer
        Get
            Return _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property

    Public Property IsMobile As Boolean
        Get
            Return _IsMobile
        End Get
        Set(value As Boolean)
            _IsMobile = value
        End Set
    End Property

#End Region


#Region "Functions"

    ''' <summary>
    ''' Check if Klarna is in use. If properties KlarnaEid and KlarnaKey is correct and LanguageId show a country that Klarna serve
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Protected Friend ReadOnly Property IsInUse(Optional ByVal ExpilcitPartpayment As Boolean = False) As Boolean
        Get
            ' Klarna counts as in use whenever UseCountry found a country; with
            ' ExpilcitPartpayment True, the webshop payment list must also hold an entry with
            ' PaymentId 13, otherwise the answer is False.
            If UseCountry = tUseCountry.None Then
                Return False
            Else
                If ExpilcitPartpayment = True Then
                    Dim myPaymenttypes As New DataTypes.Webshop.PaymenttypesCustomer
                    If myPaymenttypes(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Webshop).Exists(Function(n) n.PaymentId = 13) = False Then
                        Return False
                    End If
                End If
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Default property, so an instance can be indexed with a Boolean: obj(True) gives the same
    ''' answer as IsInUse(True).
    ''' </summary>
    Default Protected Friend ReadOnly Property Item(ByVal ExpilcitPartpayment As Boolean) As Boolean
        Get
            Return IsInUse(ExpilcitPartpayment)
        End Get
    End Property

    ''' <summary>
    ''' Get HTTPS link to Klarna's logo
    ''' </summary>
    ''' <param name="Type">Type of logo requested</param>
    ''' <value></value>
    ''' <returns></returns>
    Protected Friend ReadOnly Property GetLogoLink(ByVal Type As tLogo) As String
        Get
            ' No country means no logo, given as an empty string rather than Nothing, so the
            ' result can be tested by its length.
            If UseCountry = tUseCountry.None Then
                Return ""
            Else
                ' The base path holds a %%COUNTRY%% placeholder and each file name adds another;
                ' the Replace below swaps every occurrence at once, so the folder and the file
                ' name always get the same code.
                Dim Url As String = "https://cdn.klarna.com/public/images/%%COUNTRY%%/"
                Select Case Type
                    Case tLogo.ProductBlue
                        Url &= "logos/v1/basic/%%COUNTRY%%_basic_logo_std_blue-black.png"
                    Case tLogo.ProductWhite
                        Url &= "logos/v1/basic/%%COUNTRY%%_basic_logo_std_white.png"
                    Case tLogo.CheckoutInvoiceBlue
                        Url &= "badges/v1/invoice/%%COUNTRY%%_invoice_badge_std_blue.png"
                    Case tLogo.CheckoutInvoiceGrey
                        Url &= "badges/v1/invoice/%%COUNTRY%%_invoice_badge_std_grey.png"
                    Case tLogo.CheckoutAccountBlue
                        Url &= "badges/v1/account/%%COUNTRY%%_account_badge_std_blue.png"
                    Case tLogo.CheckoutAccountGrey
                        Url &= "badges/v1/account/%%COUNTRY%%_account_badge_std_grey.png"
                End Select

                ' The query string is appended after the path and is the same for every type; Eid
                ' cannot be empty here, because UseCountry is None without it.
                Url &= "?width=60&eid=" & KlarnaSettings.Eid

                ' UseCountry is one of the four countries here, since None returned above, so one
                ' of these branches always fills in the code.
                Select Case UseCountry
                    Case tUseCountry.Sweden
                        Url = Url.Replace("%%COUNTRY%%", "SE")
                    Case tUseCountry.Norway
                        Url = Url.Replace("%%COUNTRY%%", "NO")
                    Case tUseCountry.Finland
                        Url = Url.Replace("%%COUNTRY%%", "FI")
                    Case tUseCountry.Denmark
                        Url = Url.Replace("%%COUNTRY%%", "DK")
                End Select

                Return Url
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get HTTPS link to Klarna's terms
    ''' </summary>
    ''' <param name="Type">Type of terms requested</param>
    ''' <value></value>
    ''' <returns></returns>
    Protected Friend ReadOnly Property GetTermsLink(ByVal Type As tTerms, Optional InvoiceFee As Double = 0) As String
        Get
            ' Same empty-string result as GetLogoLink when no country applies.
            If UseCountry = tUseCountry.None Then
                Return ""
            Else
                Dim Url As String = ""
                ' InvoiceFee is used only for invoice terms; with the default 0 the link still
                ' carries a fee parameter, with the value 0.
                Select Case Type
                    Case tTerms.Invoice
                        ' The fee is turned into text with the invariant culture, so decimals
                        ' are always written with a point.
                        Url = "https://cdn.klarna.com/1.0/shared/content/legal/terms/" & KlarnaSettings.Eid & "/%%COUNTRY%%/invoice?fee=" & InvoiceFee.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Case tTerms.Account
                        Url = "https://cdn.klarna.com/1.0/shared/content/legal/terms/" & KlarnaSettings.Eid & "/%%COUNTRY%%/account"
                    ' Reached only by values outside tTerms; that address has no placeholder, so
                    ' the country replacement below leaves it as it is.
                    Case Else
                        Url = "http://www.klarna.com"
                End Select

                ' Terms use language-and-country codes such as sv_se, unlike the two-letter
                ' upper-case codes that GetLogoLink puts in its paths.
                Select Case UseCountry
                    Case tUseCountry.Sweden
                        Url = Url.Replace("%%COUNTRY%%", "sv_se")
                    Case tUseCountry.Norway
                        Url = Url.Replace("%%COUNTRY%%", "nb_no")
                    Case tUseCountry.Finland
                        Url = Url.Replace("%%COUNTRY%%", "fi_fi")
                    Case tUseCountry.Denmark
                        Url = Url.Replace("%%COUNTRY%%", "da_dk")
                End Select

                Return Url
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get lowest monthly cost
    ''' </summary>
    ''' <param name="tDataGetMonthlyLowest">Price paramters to get monthly lowest</param>
    ''' <value></value>
    ''' <returns></returns>
    Protected Friend ReadOnly Property GetMonthlyLowest(ByVal tDataGetMonthlyLowest As DataGetMonthlyLowest) As DataGetMonthlyLowest
        Get
            ' Step1 records how far the method got, and the Catch puts it in the message, so a
            ' failure while converting a price for Norway reports 210.
            Dim Step1 As Integer = 0
            Try
                Step1 = 10
                ' -1 is the signal for no monthly cost; callers must test for it before showing a
                ' price.
                If UseCountry = tUseCountry.None Then
                    Return New DataGetMonthlyLowest With {.Price = -1}
                End If
                Step1 = 20
                ' Each call makes and configures its own API object, so no configuration from an
                ' earlier call carries over.
                Dim k As New Global.Klarna.Core.API

                Step1 = 30
                ' The pclass files for each country are read from the webshop folder on the
                ' server, which is found through the current HTTP request, so this needs to run
                ' inside a request.
                Dim PathFolderWebshop As String = HttpContext.Current.Server.MapPath(New Functions.Files().Folder_Webshop)

                Step1 = 40
                ' The country comes from UseCountry, not from the passed Currency. Because
                ' DataGetMonthlyLowest is a Structure passed ByVal, the conversions below change
                ' only the local copy, never the caller's value.
                Select Case UseCountry
                    Case tUseCountry.Sweden
                        Step1 = 100
                        ' For Sweden with Currency "EUR", Price is converted from EUR to SEK and
                        ' Currency becomes "SEK", so the monthly cost is always worked out in the
                        ' country's own currency.
                        If tDataGetMonthlyLowest.Currency <> "SEK" Then
                            Step1 = 110
                            tDataGetMonthlyLowest.Price = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(tDataGetMonthlyLowest.Price, tDataGetMonthlyLowest.Currency, "SEK")
                            'None existing currency in Klarna in Scandinavia
                            tDataGetMonthlyLowest.Currency = "SEK"
                        End If

                        Step1 = 150
                        ' Config binds the API object to the country's language, currency, number
                        ' encoding and pclass file, and picks the Beta server instead of Live when
                        ' UseBetaTestServer is set; it comes before GetCheapestPClass so the
                        ' lookup runs with this country's settings.
                        k.Config(New Global.Klarna.Core.KlarnaConfig With {
                                 .EID = KlarnaSettings.Eid,
                                 .Secret = KlarnaSettings.Key,
                                 .Country = API.Country.Sweden,
                                 .Language = API.Language.Swedish,
                                 .Currency = API.Currency.SEK,
                                 .Encoding = API.Encoding.pno,
                                 .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                                 .PCStorage = "xml",
                                 .PCURI = PathFolderWebshop & "pclasses_SE.xml"
                                 })

                    Case tUseCountry.Norway
                        Step1 = 200
                        If tDataGetMonthlyLowest.Currency <> "NOK" Then
                            Step1 = 210
                            tDataGetMonthlyLowest.Price = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(tDataGetMonthlyLowest.Price, tDataGetMonthlyLowest.Currency, "NOK")
                            'None existing currency in Klarna in Scandinavia
                            tDataGetMonthlyLowest.Currency = "NOK"
                        End If

                        Step1 = 250
                        k.Config(New Global.Klarna.Core.KlarnaConfig With {
                                 .EID = KlarnaSettings.Eid,
                                 .Secret = KlarnaSettings.Key,
                                 .Country = API.Country.Norway,
                                 .Language = API.Language.Norwegian,
                                 .Currency = API.Currency.NOK,
                                 .Encoding = API.Encoding.pno_no,
                                 .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                                 .PCStorage = "xml",
                                 .PCURI = PathFolderWebshop & "pclasses_NO.xml"
                                 })

                    Case tUseCountry.Finland
                        Step1 = 300
                        If tDataGetMonthlyLowest.Currency <> "EUR" Then
                            Step1 = 310
                            tDataGetMonthlyLowest.Price = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(tDataGetMonthlyLowest.Price, tDataGetMonthlyLowest.Currency, "EUR")
                            'None existing currency in Klarna in Scandinavia
                            tDataGetMonthlyLowest.Currency = "EUR"
                        End If

                        Step1 = 350
                        k.Config(New Global.Klarna.Core.KlarnaConfig With {
                                 .EID = KlarnaSettings.Eid,
                                 .Secret = KlarnaSettings.Key,
                                 .Country = API.Country.Finland,
                                 .Language = API.Language.Finnish,
                                 .Currency = API.Currency.EUR,
                                 .Encoding = API.Encoding.fin,
                                 .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                                 .PCStorage = "xml",
                                 .PCURI = PathFolderWebshop & "pclasses_FI.xml"
                                 })

                    Case tUseCountry.Denmark
                        Step1 = 400
                        If tDataGetMonthlyLowest.Currency <> "DKK" Then
                            Step1 = 410
                            tDataGetMonthlyLowest.Price = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(tDataGetMonthlyLowest.Price, tDataGetMonthlyLowest.Currency, "DKK")
                            'None existing currency in Klarna in Scandinavia
                            tDataGetMonthlyLowest.Currency = "DKK"
                        End If

                        Step1 = 450
                        k.Config(New Global.Klarna.Core.KlarnaConfig With {
                                 .EID = KlarnaSettings.Eid,
                                 .Secret = KlarnaSettings.Key,
                                 .Country = API.Country.Denmark,
                                 .Language = API.Language.Danish,
                                 .Currency = API.Currency.DKK,
                                 .Encoding = API.Encoding.dk,
                                 .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                                 .PCStorage = "xml",
                                 .PCURI = PathFolderWebshop & "pclasses_DK.xml"
                                 })
                End Select

                Step1 = 500
                Dim myCalc As New Calc
                Step1 = 510
                ' The cheapest pclass for the product-page calculation is chosen for the converted
                ' price, and CalcMonthlyCost then gives the monthly amount for that class and that
                ' price.
                Dim tPclass As PClass = k.GetCheapestPClass(tDataGetMonthlyLowest.Price, API.CalculateOn.ProductPage)
                Step1 = 520
                Dim cost As Double = myCalc.CalcMonthlyCost(tDataGetMonthlyLowest.Price, tPclass, API.CalculateOn.ProductPage)
                Step1 = 550
                ' A monthly cost equal to the full price is treated as no monthly offer and
                ' returns the same -1 signal; the exact Double comparison matches only an
                ' identical value.
                If cost = tDataGetMonthlyLowest.Price Then
                    'No Klarna invoice
                    Return New DataGetMonthlyLowest With {.Price = -1}
                End If

                Step1 = 600
                ' The currency returned is the country's currency after any conversion, which need
                ' not be the one passed in.
                Return New DataGetMonthlyLowest With {.Price = cost, .Currency = tDataGetMonthlyLowest.Currency}

            Catch ex As Exception
                ' Every failure, from the library, the currency conversion or the file path, is
                ' rethrown with the step number in the message and the original exception as
                ' InnerException.
                Throw New Exception("Unable to calculate monthly cost (Handlers.Webshop.Payment.Klarna.GetMonthlyLowest) [" & Step1 & "] " & ex.Message, ex)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Get list of partpayment products
    ''' </summary>
    ''' <param name="CountryId">Country</param>
    ''' <param name="PriceTotal">Total price</param>
    ''' <value></value>
    ''' <returns></returns>
    Protected Friend ReadOnly Property GetPartpaymentList(ByVal CountryId As Integer, ByVal PriceTotal As Double) As List(Of tPartPayment)
        Get
            ' Step numbers follow the same scheme as in GetMonthlyLowest, so the message shows
            ' which country branch failed.
            Dim Step1 As Integer = 0
            Try
                Step1 = 10
                ' The list is built once per CountryId and PriceTotal and then returned as it is
                ' while later calls pass the same values.
                If _PartPaymentList Is Nothing OrElse CountryId <> _PartPaymentCountryId OrElse PriceTotal <> _PartPaymentPriceTotal Then
                    Step1 = 20
                    Dim myKlarna As New Global.Klarna.Core.API

                    Step1 = 30
                    Dim PathFolderWebshop As String = HttpContext.Current.Server.MapPath(New Functions.Files().Folder_Webshop)

                    Step1 = 40
                    ' The list is stored before the country is checked. For an unknown CountryId
                    ' the first call returns Nothing, and later calls with the same values return
                    ' this empty list.
                    _PartPaymentList = New List(Of tPartPayment)
                    ' The key keeps PriceTotal as passed, before the conversion below, so a repeat
                    ' call with the same unconverted total returns the cached list.
                    _PartPaymentCountryId = CountryId
                    _PartPaymentPriceTotal = PriceTotal
                    ' Unlike GetMonthlyLowest, the country here comes from the CountryId argument
                    ' and UseCountry is not checked. PriceTotal is taken to be in the webshop's
                    ' standard currency: for CountryId 34 with standard currency SEK, it is
                    ' converted from SEK to NOK.
                    Select Case CountryId
                        Case 43
                            Step1 = 100
                            If SettingsWebshop.Currency_Standard <> "SEK" Then
                                Step1 = 110
                                PriceTotal = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(PriceTotal, SettingsWebshop.Currency_Standard, "SEK")
                                'None existing currency in Klarna in Scandinavia
                            End If

                            Step1 = 150
                            myKlarna.Config(New Global.Klarna.Core.KlarnaConfig With {
                                     .EID = KlarnaSettings.Eid,
                                     .Secret = KlarnaSettings.Key,
                                     .Country = API.Country.Sweden,
                                     .Language = API.Language.Swedish,
                                     .Currency = API.Currency.SEK,
                                     .Encoding = API.Encoding.pno,
                                     .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                                     .PCStorage = "xml",
                                     .PCURI = PathFolderWebshop & "pclasses_SE.xml"
                                     })

                        Case 34
                            Step1 = 200
                            If SettingsWebshop.Currency_Standard <> "NOK" Then
                                Step1 = 210
                                PriceTotal = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(PriceTotal, SettingsWebshop.Currency_Standard, "NOK")
                                'None existing currency in Klarna in Scandinavia
                            End If

                            Step1 = 250
                            myKlarna.Config(New Global.Klarna.Core.KlarnaConfig With {
                                     .EID = KlarnaSettings.Eid,
                                     .Secret = KlarnaSettings.Key,
                                     .Country = API.Country.Norway,
                                     .Language = API.Language.Norwegian,
                                     .Currency = API.Currency.NOK,
                                     .Encoding = API.Encoding.pno_no,
                                     .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                                     .PCStorage = "xml",
                                     .PCURI = PathFolderWebshop & "pclasses_NO.xml"
                                     })

                        Case 15
                            Step1 = 300
                            If SettingsWebshop.Currency_Standard <> "EUR" Then
                                Step1 = 310
                                PriceTotal = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(PriceTotal, SettingsWebshop.Currency_Standard, "EUR")
                                'None existing currency in Klarna in Scandinavia
                            End If

                            Step1 = 350
                            myKlarna.Config(New Global.Klarna.Core.KlarnaConfig With {
                                     .EID = KlarnaSettings.Eid,
                                     .Secret = KlarnaSettings.Key,
                                     .Country = API.Country.Finland,
                                     .Language = API.Language.Finnish,
                                     .Currency = API.Currency.EUR,
                                     .Encoding = API.Encoding.fin,
                                     .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                                     .PCStorage = "xml",
                                     .PCURI = PathFolderWebshop & "pclasses_FI.xml"
                                     })

                        Case 13
                            Step1 = 400
                            If SettingsWebshop.Currency_Standard <> "DKK" Then
                                Step1 = 410
                                PriceTotal = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(PriceTotal, SettingsWebshop.Currency_Standard, "DKK")
                                'None existing currency in Klarna in Scandinavia
                            End If

                            Step1 = 450
                            myKlarna.Config(New Global.Klarna.Core.KlarnaConfig With {
                                     .EID = KlarnaSettings.Eid,
                                     .Secret = KlarnaSettings.Key,
                                     .Country = API.Country.Denmark,
                                     .Language = API.Language.Danish,
                                     .Currency = API.Currency.DKK,
                                     .Encoding = API.Encoding.dk,
                                     .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                                     .PCStorage = "xml",
                                     .PCURI = PathFolderWebshop & "pclasses_DK.xml"
                                     })

                        Case Else
                            Return Nothing
                    End Select

                    Step1 = 500
                    ' Texts are looked up in the language held in _LanguageId, so LanguageId must
                    ' be set before the call.
                    Dim myText As New DataTypes.TextsStandard() With {.LanguageId = _LanguageId}
                    Dim myProducthandler As New ProductHandler
                    ' CurrencyRateCalculate is passed to CurrencyCalculate when each monthly price
                    ' is formatted; it starts at 0, becomes 1 once a Finnish class is met, and
                    ' stays 1 for the classes after it in this loop.
                    Dim CurrencyRateCalculate As Integer = 0
                    Dim myCalc As New Calc
                    Dim PClassList As List(Of PClass)
                    PClassList = myKlarna.GetPClasses(999)
                    ' Only pclasses that have not expired and whose minimum amount is at or below
                    ' the converted total are kept, so a total of 500 skips a class with a minimum
                    ' of 1000.
                    For Each l As PClass In PClassList.FindAll(Function(n) n.ExpireDate >= Date.Now And n.MinAmountForPClass <= PriceTotal)
                        Dim fClass = New tPartPayment
                        fClass.PClassID = l.PClassID
                        fClass.Country = l.Country.ToString

                        ' Currency follows the pclass's own country; a country outside these four
                        ' leaves Currency unset.
                        Select Case l.Country
                            Case API.Country.Denmark
                                fClass.Currency = "DKK"
                            Case API.Country.Finland
                                fClass.Currency = "EUR" 'Temp
                                CurrencyRateCalculate = 1
                            Case API.Country.Norway
                                fClass.Currency = "NOK"
                            Case API.Country.Sweden
                                fClass.Currency = "SEK"
                        End Select

                        ' The monthly cost uses the checkout-page calculation, whereas
                        ' GetMonthlyLowest uses the product-page one, so the two need not match
                        ' for the same price.
                        fClass.MonthlyPayment = myCalc.CalcMonthlyCost(PriceTotal, l, API.CalculateOn.CheckoutPage)
                        ' Account classes get two standard texts with %%PRICE%% replaced by the
                        ' formatted monthly payment; delay classes show only the class
                        ' description, with no price; every other type shows the description
                        ' followed by the monthly-price text.
                        Select Case l.Type 'PClassType
                            Case PClass.PClassType.ACCOUNT
                                fClass.Description = myText.Text(Nothing, Functions3DG.TextsStandardEnum.Webshop.Klarna_Lang_204) & " - " & myText.Text(Nothing, Functions3DG.TextsStandardEnum.Webshop.Klarna_Lang_206).Replace("%%PRICE%%", myProducthandler.CurrencyCalculate(fClass.MonthlyPayment, fClass.Currency, CurrencyRateCalculate))
                            Case PClass.PClassType.DELAY
                                fClass.Description = l.Description
                            Case Else
                                fClass.Description = l.Description & " - " & myText.Text(Nothing, Functions3DG.TextsStandardEnum.Webshop.Klarna_Lang_206).Replace("%%PRICE%%", myProducthandler.CurrencyCalculate(fClass.MonthlyPayment, fClass.Currency, CurrencyRateCalculate))
                        End Select

                        ' A positive interest rate appends the rate text and the rate, so 19.5
                        ' adds " (", the Klarna_Lang_205 text, " 19.5%)". The & operator formats
                        ' the Double with the current culture, so the decimal sign can be a comma.
                        If l.InterestRate > 0 Then
                            fClass.Description &= " (" & myText.Text(Nothing, Functions3DG.TextsStandardEnum.Webshop.Klarna_Lang_205) & " " & l.InterestRate & "%)"
                        End If

                        _PartPaymentList.Add(fClass)
                    Next
                    ' Sorted with the cheapest monthly payment first: payments of 120 and 85 come
                    ' out as 85 and then 120.
                    _PartPaymentList.Sort(Function(a As tPartPayment, b As tPartPayment) a.MonthlyPayment.CompareTo(b.MonthlyPayment))

                    myText = Nothing
                    myProducthandler = Nothing
                    myCalc = Nothing
                    myKlarna = Nothing
                End If

                ' The cached list itself is returned, not a copy, so a caller that changes it also
                ' changes what later calls with the same key get.
                Return _PartPaymentList
            Catch ex As Exception
                ' Failures are rethrown the same way as in GetMonthlyLowest, with the step number
                ' and the original exception.
                Throw New Exception("Unable to calculate monthly costs (Handlers.Webshop.Payment.Klarna.GetPartpaymentList) [" & Step1 & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Get address based on orgnr/pno
    ''' </summary>
    ''' <param name="orgnr">Organization or personnumber</param>
    ''' <value></value>
    ''' <returns></returns>
    Protected Friend ReadOnly Property GetAddress(ByVal orgnr As String) As Global.Klarna.Core.Address
        Get
            Dim Step1 As Integer = 0
            Try
                Step1 = 10
                ' The country check only decides whether a lookup happens at all; the lookup
                ' itself is always configured for Sweden with pno encoding, whichever of the four
                ' countries UseCountry found.
                If UseCountry = tUseCountry.None Then
                    Return Nothing
                End If

                Step1 = 20
                Dim k As New API

                Step1 = 30
                Dim PathFolderWebshop As String = HttpContext.Current.Server.MapPath(New Functions.Files().Folder_Webshop)

                Step1 = 40
                k.Config(New KlarnaConfig With {
                         .EID = KlarnaSettings.Eid,
                         .Secret = KlarnaSettings.Key,
                         .Country = API.Country.Sweden,
                         .Language = API.Language.Swedish,
                         .Currency = API.Currency.SEK,
                         .Encoding = API.Encoding.pno,
                         .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                         .PCStorage = "xml",
                         .PCURI = PathFolderWebshop & "pclasses_SE.xml"
                         })


                Step1 = 50
                ' The client address of the current request is sent along with the lookup.
                k.ClientIP = Web.HttpContext.Current.Request.UserHostAddress

                Step1 = 60
                ' The number is sent with pno encoding and the GA_GIVEN flag; when several
                ' addresses come back only the first is returned, and an empty list gives Nothing.
                Dim myAddress As List(Of Address) = k.GetAddresses(orgnr, API.Encoding.pno, API.GetAddressFlag.GA_GIVEN)

                Step1 = 70
                Return If(myAddress.Count = 0, Nothing, myAddress(0))

            Catch ex As Exception
                Throw New Exception("Unable to get address (Handlers.Webshop.Payment.Klarna.GetAddress) [" & Step1 & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reserves the order total at Klarna. It converts the order to the country's currency, sends
    ''' each cart row, the freight and any remaining difference as articles, then reserves the
    ''' amount and records the result on the order. It returns False for an unsupported country and
    ''' for a failed or refused reservation, and True only after the order was saved with an
    ''' accepted or pending status; other errors are rethrown.
    ''' </summary>
    Protected Friend Function CreateReservation(ByVal tOrder As DataTypes.Webshop.Order) As Boolean
        Dim Step1 As Integer = 0
        Try
            Step1 = 10
            Dim k As New API

            Step1 = 20
            Dim PathFolderWebshop As String = HttpContext.Current.Server.MapPath(New Functions.Files().Folder_Webshop)

            Step1 = 30
            ' SumTotal is the order total including VAT in the standard currency; it is scaled by
            ' Rate further down only when the order currency differs from the standard one.
            Dim SumTotal As Double = tOrder.PriceTotal + tOrder.VatTotal
            Dim SumInvoice As Double = 0

            Step1 = 40
            Dim myText As New DataTypes.TextsStandard With {.LanguageId = tOrder.LanguageId}

            Step1 = 50
            ' Unlike the other Klarna calls, this one does not check UseCountry; the order's own
            ' Country decides, and any other country returns False before anything is sent.
            Select Case tOrder.Country
                Case 43
                    Step1 = 100
                    ' An order in another currency is switched to SEK, and Rate becomes the value
                    ' of one unit of the standard currency in SEK; an order already in SEK keeps
                    ' its existing Rate.
                    If tOrder.Currency <> "SEK" Then
                        Step1 = 110
                        tOrder.Currency = "SEK"
                        tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1.0, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    End If

                    Step1 = 150
                    k.Config(New KlarnaConfig With {
                             .EID = KlarnaSettings.Eid,
                             .Secret = KlarnaSettings.Key,
                             .Country = API.Country.Sweden,
                             .Language = API.Language.Swedish,
                             .Currency = API.Currency.SEK,
                             .Encoding = API.Encoding.pno,
                             .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                             .PCStorage = "xml",
                             .PCURI = PathFolderWebshop & "pclasses_SE.xml"
                             })

                Case 34
                    Step1 = 200
                    If tOrder.Currency <> "NOK" Then
                        Step1 = 210
                        tOrder.Currency = "NOK"
                        tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1.0, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    End If

                    Step1 = 250
                    k.Config(New KlarnaConfig With {
                             .EID = KlarnaSettings.Eid,
                             .Secret = KlarnaSettings.Key,
                             .Country = API.Country.Norway,
                             .Language = API.Language.Norwegian,
                             .Currency = API.Currency.NOK,
                             .Encoding = API.Encoding.pno_no,
                             .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                             .PCStorage = "xml",
                             .PCURI = PathFolderWebshop & "pclasses_NO.xml"
                             })

                Case 15
                    Step1 = 300
                    If tOrder.Currency <> "EUR" Then
                        Step1 = 310
                        tOrder.Currency = "EUR"
                        tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1.0, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    End If

                    Step1 = 350
                    k.Config(New KlarnaConfig With {
                             .EID = KlarnaSettings.Eid,
                             .Secret = KlarnaSettings.Key,
                             .Country = API.Country.Finland,
                             .Language = API.Language.Finnish,
                             .Currency = API.Currency.EUR,
                             .Encoding = API.Encoding.fin,
                             .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                             .PCStorage = "xml",
                             .PCURI = PathFolderWebshop & "pclasses_FI.xml"
                             })

                Case 13
                    Step1 = 400
                    If tOrder.Currency <> "DKK" Then
                        Step1 = 410
                        tOrder.Currency = "DKK"
                        tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1.0, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    End If

                    Step1 = 450
                    k.Config(New KlarnaConfig With {
                             .EID = KlarnaSettings.Eid,
                             .Secret = KlarnaSettings.Key,
                             .Country = API.Country.Denmark,
                             .Language = API.Language.Danish,
                             .Currency = API.Currency.DKK,
                             .Encoding = API.Encoding.dk,
                             .Mode = If(KlarnaSettings.UseBetaTestServer = True, API.KlarnaServer.Beta, API.KlarnaServer.Live),
                             .PCStorage = "xml",
                             .PCURI = PathFolderWebshop & "pclasses_DK.xml"
                             })

                Case Else
                    Return False
            End Select

            Step1 = 1000
            ' After the switch above, Currency is the country's currency, so SumTotal is scaled
            ' only when that differs from the standard currency; a total of 1000 with Rate 1.1
            ' becomes 1100.
            If tOrder.Currency <> SettingsWebshop.Currency_Standard Then
                SumTotal = SumTotal * tOrder.Rate
            End If

            Step1 = 1010
            k.ClientIP = Web.HttpContext.Current.Request.UserHostAddress

            Step1 = 1020
            ' A ThreatMetrix object made from the Eid supplies the device id that is attached to
            ' the reservation through SessionID.
            Dim ThreatMetrix As New Global.Klarna.Core.Checkout.ThreatMetrix(KlarnaSettings.Eid)
            Dim SessionID As New Global.Klarna.Core.Structs.SessionID
            SessionID.DeviceID1 = ThreatMetrix.SessionID
            k.SessionID = SessionID

            Step1 = 1200
            'Articles
            For Each l As DataTypes.Webshop.ShoppingCart In tOrder.TempOrderDetailList
                ' Step1 rises by one per cart row, so an error on the third row reports 1203.
                Step1 += 1
                Dim RowPriceVatInclStandard As Double
                ' Each row becomes a unit price including VAT in the order currency: RowPrice 200,
                ' RowVat 50, Amount 2 and Rate 1 give (100 + 25) × 1 = 125 per unit, and 250 is
                ' added to SumInvoice. Unlike SumTotal, this always multiplies by Rate.
                RowPriceVatInclStandard = (l.RowPrice / l.Amount + l.RowVat / l.Amount) * tOrder.Rate
                ' The VAT comes from this ProductHandler, while the article number and name come
                ' from a second one made for the same product and language.
                Dim VatProduct As Integer = New ProductHandler() With {.ProductId = l.ProductId, .LanguageId = tOrder.LanguageId}.VATproduct

                SumInvoice = SumInvoice + (RowPriceVatInclStandard * (l.Amount))

                With New ProductHandler() With {.ProductId = l.ProductId, .LanguageId = tOrder.LanguageId}
                    k.AddArticle(l.Amount, .ArtNo, .Name, RowPriceVatInclStandard, VatProduct, 0, 32) 'GoodIsGoods = 32
                End With 'myProduct
            Next

            Step1 = 1500
            'Freight
            If tOrder.FreightCost > 0 Then
                Step1 = 1510
                Dim FreightPriceVatIncl As Double = tOrder.FreightCost * tOrder.Rate
                SumInvoice = SumInvoice + FreightPriceVatIncl
                FreightPriceVatIncl = FreightPriceVatIncl * (0.8)
                k.AddArticle(1, "", myText.Text(Nothing, Functions3DG.TextsStandardEnum.Webshop.Klarna_Lang_147), FreightPriceVatIncl, 25, 0, 8) 'GoodIsShipment = 8
            End If

            Step1 = 1550
            'Invoicefee
            If SumTotal > SumInvoice Then
                Step1 = 1560
                Dim InvoiceFeeVatIncl As Double = SumTotal - SumInvoice

                SumInvoice = SumInvoice + InvoiceFeeVatIncl
                InvoiceFeeVatIncl = InvoiceFeeVatIncl * (0.8)
                k.AddArticle(1, "", myText.Text(Nothing, Functions3DG.TextsStandardEnum.Webshop.Klarna_Lang_331), InvoiceFeeVatIncl, 25, 0, 16) 'GoodIsHandling = 16
            End If

            Step1 = 1600
            ' Other countries already returned False above, so the Sweden defaults never decide
            ' anything as long as both Select blocks list the same four countries.
            Dim KlarnaCountry As API.Country = API.Country.Sweden
            Dim KlarnaEncoding As API.Encoding = API.Encoding.pno
            Select Case tOrder.Country
                Case 43
                    KlarnaCountry = API.Country.Sweden
                    KlarnaEncoding = API.Encoding.pno
                Case 34
                    KlarnaCountry = API.Country.Norway
                    KlarnaEncoding = API.Encoding.pno_no
                Case 15
                    KlarnaCountry = API.Country.Finland
                    KlarnaEncoding = API.Encoding.fin
                Case 13
                    KlarnaCountry = API.Country.Denmark
                    KlarnaEncoding = API.Encoding.dk
            End Select

            Step1 = 1610
            ' With a second address line, PostAdress1 goes in the earlier address field and
            ' PostAdress2 in the street field; without it, PostAdress1 is the street and the
            ' earlier field is empty. The billing address below uses exactly the same values.
            Dim myShipmentAddress As New ShippingAddress(tOrder.Mail, tOrder.PhoneNo, tOrder.MobileNo, tOrder.FirstName, tOrder.LastName, If(tOrder.PostAdress2.Trim.Length > 0, tOrder.PostAdress1, ""), If(tOrder.PostAdress2.Trim.Length > 0, tOrder.PostAdress2, tOrder.PostAdress1), tOrder.PostZip, tOrder.PostCity, KlarnaCountry, "", "", tOrder.Company)

            Step1 = 1620
            Dim myBillingAddress As New BillingAddress(tOrder.Mail, tOrder.PhoneNo, tOrder.MobileNo, tOrder.FirstName, tOrder.LastName, If(tOrder.PostAdress2.Trim.Length > 0, tOrder.PostAdress1, ""), If(tOrder.PostAdress2.Trim.Length > 0, tOrder.PostAdress2, tOrder.PostAdress1), tOrder.PostZip, tOrder.PostCity, KlarnaCountry, "", "", tOrder.Company)

            Step1 = 1650
            k.SetAddresses(myShipmentAddress, myBillingAddress)
            ' The order number is sent as OrderID1, so the reservation carries the webshop's own
            ' order number.
            k.OrderID1 = tOrder.OrderNo

            Step1 = 1700
            Dim ReservationResult As String()
            Try
                ' A failed ReserveAmount call is not rethrown: its message is kept in KlarnaError
                ' and False is returned, so nothing on the order has been saved at this point.
                ReservationResult = k.ReserveAmount(tOrder.OrgNo, Nothing, SumTotal, API.Flag.NO_FLAG, tOrder.KlarnaPclass, KlarnaEncoding)
            Catch ex As Exception
                _KlarnaError = ex.Message
                Return False
            End Try
            Step1 = 1710
            Dim orderStatus As API.OrderStatus
            ' Element 1 of the result is the status as a number, and element 0 is the text that is
            ' appended to TransactCardtype after a semicolon.
            orderStatus = Convert.ToInt32(ReservationResult(1))

            Step1 = 1720
            ' Only OK and PENDING lead to TempSave and True; any other status returns False
            ' without saving the order.
            Select Case orderStatus
                Case API.OrderStatus.OK
                    tOrder.TransactCardtype &= ";" & ReservationResult(0)
                    tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.KlarnaReservationAccepted
                Case API.OrderStatus.PENDING
                    tOrder.TransactCardtype &= ";" & ReservationResult(0)
                    tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.KlarnaReservationPending
                Case Else
                    Return False
            End Select

            tOrder.TempSave()
            k = Nothing

            Return True
        Catch ex As Exception
            ' Errors outside the reservation call are rethrown with the step number and the
            ' original exception, as in the other methods.
            Throw New Exception("Unable to reserve amount at Klarna (Handlers.Webshop.Payment.Klarna.CreateReservation) [" & Step1 & "] " & ex.Message, ex)
        End Try
    End Function
#End Region
End Class
End Namespace
