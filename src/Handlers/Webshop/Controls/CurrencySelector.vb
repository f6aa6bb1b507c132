' Builds a currency picker from the currencies configured for the webshop and for booking. It also
' reads the visitor's chosen currency from a cookie and writes a new choice back to that cookie.
' Selector loads a user control and passes it the merged, sorted list and the current choice from
' GetSelected. The control receives its values through reflection. SetSelected and GetSelected
' share one cookie key, so a choice saved by one is read by the other on the next request.
Imports System.Web
Imports System.Collections.Generic
Imports System.Linq
Namespace Handlers.Webshop.Controls
    Public Class CurrencySelector
        Inherits System.Web.UI.Page
        Private Const CookieKey As String = "Currency"

        Private _LanguageId As Integer
        Public Property LanguageId As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal value As Integer)
                _LanguageId = value
            End Set
        End Property

        ''' <summary> Get Currency selector </summary>
        ReadOnly Property Selector() As Web.UI.Control
            Get
                ' Returned unchanged, as an empty control, when neither settings source lists any
                ' currency.
                Dim uCurrencySelect As New System.Web.UI.UserControl
                Dim CurrencyList As New List(Of DataTypes.Webshop.Currency)
                Dim MainSetting As New DataTypes.Webshop.Settings(True)
                ' Webshop codes are split on ";" and its standard currency is added if it is
                ' missing. For example, "EUR;USD" with standard "DKK" gives EUR, USD, DKK.
                If MainSetting.Currency_Types.Length > 0 Then
                    Dim Allowed() As String = MainSetting.Currency_Types.Split(";"c)
                    For Each Attroid In Allowed
                        CurrencyList.Add(New DataTypes.Webshop.Currency(Attroid))
                    Next
                    If CurrencyList.Exists(Function(n) n.CurrencyShort = MainSetting.Currency_Standard) = False Then
                        CurrencyList.Add(New DataTypes.Webshop.Currency(MainSetting.Currency_Standard))
                    End If
                End If
                Dim BookingSetting As New DataTypes.Booking.Settings(True)
                If BookingSetting.Currency_Types.Length > 0 Then
                    ' Adds only the booking codes that are not already in the list. Continuing the
                    ' example, "USD;GBP" adds only GBP.
                    For Each Attroid As String In BookingSetting.Currency_Types.Split(";"c).ToList().FindAll(Function(m) CurrencyList.Exists(Function(n) n.CurrencyShort = m) = False)
                        CurrencyList.Add(New DataTypes.Webshop.Currency(Attroid))
                    Next
                    If CurrencyList.Exists(Function(n) n.CurrencyShort = BookingSetting.Currency_Standard) = False Then
                        CurrencyList.Add(New DataTypes.Webshop.Currency(BookingSetting.Currency_Standard))
                    End If
                End If

                If CurrencyList.Count > 0 Then
                    ' Orders the list by short code, so the example becomes DKK, EUR, GBP, USD.
                    CurrencyList.Sort(Function(a As DataTypes.Webshop.Currency, b As DataTypes.Webshop.Currency) a.CurrencyShort.CompareTo(b.CurrencyShort))
                    uCurrencySelect = LoadControl("~/UserControls/Webshop/Products/CurrencySelect/CurrencySelect1/CurrencySelect1.ascx")
                    ' The properties are looked up by name, so the loaded control must expose
                    ' CurrencyList, CurrencySelected and LanguageId; if one is missing,
                    ' GetProperty returns Nothing and SetValue throws.
                    uCurrencySelect.GetType().GetProperty("CurrencyList").SetValue(uCurrencySelect, CurrencyList, Nothing)
                    uCurrencySelect.GetType().GetProperty("CurrencySelected").SetValue(uCurrencySelect, GetSelected, Nothing)
                    uCurrencySelect.GetType().GetProperty("LanguageId").SetValue(uCurrencySelect, _LanguageId, Nothing)
                End If

                MainSetting = Nothing
                BookingSetting = Nothing

                Return uCurrencySelect
            End Get
        End Property

        ''' <summary>
        ''' Tries the cookie first, then the webshop standard currency (only when the webshop lists
        ''' currency types), then the booking standard currency.
        ''' </summary>
        ReadOnly Property GetSelected As String
            Get
                Dim hCookies As New QuasaDex.Functions.Cookies
                Dim ret As String = hCookies(CookieKey)
                If ret.Length < 1 Then
                    Dim MainSetting As New DataTypes.Webshop.Settings(True)
                    If MainSetting.Currency_Types.Length > 0 Then ret = MainSetting.Currency_Standard
                End If
                If ret.Length < 1 Then
                    Dim BookingSetting As New DataTypes.Booking.Settings(True)
                    ret = BookingSetting.Currency_Standard
                End If
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Stores the chosen code in the cookie and redirects to the full current URL, so the page
        ''' reloads with the new currency. Response.Redirect ends the response, so no code after it
        ''' runs.
        ''' </summary>
        Function SetSelected(ByVal Currency As String) As Boolean
            Dim hCookies As New QuasaDex.Functions.Cookies
            hCookies(CookieKey) = Currency
            HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullRawURL(True, True))
        End Function


    End Class
End Namespace
