' Routes feed, checkout, payment, booking, report and site-function requests to their handlers by
' the file name in the request path. ProcessRequest takes the last path segment, cuts it at its
' first dot and lowercases it. Each case then creates a new handler and passes it the whole
' context, so that handler writes the response itself. Several names lead to one method, and a
' name that matches no case leaves the response empty.
Imports System.Web

Namespace HttpHandlers
    Public Class SystemXML : Implements System.Web.IHttpHandler

        ''' <summary>
        ''' You will need to configure this handler in the Web.config file of your 
        ''' web and register it with IIS before being able to use it. For more information
        ''' see the following link: http://go.microsoft.com/?linkid=8101007
        ''' </summary>
        ''' <value>
        ''' <c>true</c> if [is reusable]; otherwise, <c>false</c>.
        ''' </value>
        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                ' A new instance serves each request. The class has no fields, so nothing here
                ' depends on reuse.
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            ' The path, not RawUrl: a query may hold slashes (a provider's Base64 MAC).
            Dim process As String = context.Request.Path.Substring(context.Request.Path.LastIndexOf("/") + 1)
            ' The segment is cut at its first dot: /feeds/ProductSearch.xml gives ProductSearch,
            ' and a.b.xml gives a. For a segment with no dot, IndexOf returns -1, and Substring
            ' then throws ArgumentOutOfRangeException.
            process = process.Substring(0, process.IndexOf("."))
            ' Lowercasing makes matching case-insensitive, and the whole stem must equal a case
            ' name; prefixes do not match.
            Select Case process.ToLower
                ' Each handler is built for this one call and writes its own output through the
                ' context. Adding an endpoint therefore needs a case here as well as the handler
                ' method.
                Case "productsearch" : Call New Handlers.Webshop.ProductSearch().AutosuggestFeed(context)
                Case "shoppingcart" : Call New Handlers.Webshop.ShoppingCartHandler().ShoppingcartFeed(context)
                Case "checkouttemp" : Call New Handlers.Webshop.CheckOutHandler.Feeds().CheckoutTemp(context)
                Case "getaddress-klarna" : Call New Handlers.Webshop.CheckOutHandler.Feeds().GetAddressKlarna(context)

                Case "getaddress-handelsbanken-klarna"
                ' Each payment class is reached through several names, one per method. ShopWindow,
                ' ReturnWindow, ServerCall and OSN each have their own entry.
                Case "startshopdibs" : Call New Handlers.Webshop.Payment.Dibs().ShopWindow(context)
                Case "dibsshop" : Call New Handlers.Webshop.Payment.Dibs().ServerCall(context)
                Case "paysonshop" : Call New Handlers.Webshop.Payment.Payson().ServerCall(context)
                Case "startshophandelsbanken" : Call New Handlers.Webshop.Payment.Handelsbanken().ShopWindow(context)
                Case "returnshophandelsbanken" : Call New Handlers.Webshop.Payment.Handelsbanken().ReturnWindow(context)

                Case "handelsbanken-osn" : Call New Handlers.Webshop.Payment.Handelsbanken().OSN(context)

                ' The order report is served through the same dispatch as the feeds.
                Case "order" : Call New Reports.Webshop.Order().ShowReport(context)

                Case "getalternativeproduct" : Call New Handlers.Webshop.ProductHandler.Feeds().GetAlternativeProduct(context)
                ' Each of these cases maps two names to one method of the same Feeds class. As a
                ' result, both checkout variants share delivery type, price, campaign and bonus
                ' handling.
                Case "payson-deliverytypes", "klarnaco-deliverytypes" : Call New Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds().getDeliverytypes(context)
                Case "payson-deliverytype-set", "klarnaco-deliverytype-set" : Call New Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds().setDeliverytype(context)
                Case "payson-price", "klarnaco-price" : Call New Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds().getPrice(context)
                Case "payson-campain-set", "klarnaco-campain-set" : Call New Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds().setCampain(context)
                Case "payson-bonus-set", "klarnaco-bonus-set" : Call New Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds().setBonus(context)
                Case "payson-co2" : Call New Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds().paysonCO2(context)
                Case "terms" : Call New Handlers.Webshop.CheckOutHandler.Feeds().showTerms(context)
                Case "payson-address-changed" : Call New Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds().AddressChanged(context)
                Case "pco2-notify" : Call New Handlers.Webshop.Payment.PaysonCheckout2().ServerCall(context)
                ' These checkout names are split between two classes: Feeds methods, and the
                ' payment class with ServerCall and scShippingOptionUpdate.
                Case "klarna-co" : Call New Handlers.Webshop.CheckOutHandler.KlarnaCheckout.Feeds().klarnaCO(context)
                Case "klarna-co-country" : Call New Handlers.Webshop.CheckOutHandler.KlarnaCheckout.Feeds().klarnaCO_country(context)
                Case "klarna-co-push" : Call New Handlers.Webshop.Payment.KlarnaCheckout().ServerCall(context)
                Case "klarna-co-sou" : Call New Handlers.Webshop.Payment.KlarnaCheckout().scShippingOptionUpdate(context)
                Case "klarna-co-addresschange" : Call New Handlers.Webshop.CheckOutHandler.KlarnaCheckout.Feeds().klarnaCO_addresschange(context)

                ' Both names call the same ShopBooking method. Only the booking type argument
                ' tells object bookings from place bookings.
                Case "obstartdibs" : Call New Handlers.Webshop.Payment.Dibs().ShopBooking(context, Handlers.Webshop.Payment.Dibs.eBookingType.ObjectBooking)
                Case "plstartdibs" : Call New Handlers.Webshop.Payment.Dibs().ShopBooking(context, Handlers.Webshop.Payment.Dibs.eBookingType.PlaceBooking)
                Case "dibsbooking" : Call New Handlers.Webshop.Payment.Dibs().ServerCallBooking(context)
                ' The language and mobile flag come from the query string and are converted with
                ' CInt and CBool. A value these cannot convert, such as lang=en, throws
                ' InvalidCastException before ReplyBooking runs.
                Case "bookingthankyou" : Call New Handlers.Booking.PaymentTypesHandler(CInt(context.Request.QueryString("lang")), CBool(context.Request.QueryString("ismobile"))).ReplyBooking(context)
                Case "dibsgeneric" : Call New Handlers.Webshop.Payment.Dibs().ServerCallGeneric(context)

                ' Site-function feeds are reached the same way as the shop handlers.
                Case "instagram" : Call New Handlers.SiteFunctions.Controls.Instagram.Feeds().InstagramData(context)
                Case "cookie" : Call New Handlers.SiteFunctions.Controls.CookieInfo.Feeds().CookieInfoText(context)
                Case "newsletter" : Call New Handlers.SiteFunctions.Controls.Newsletter().GetNewsletterPage(context)

                Case "username-check" : Call New Handlers.SiteFunctions.Controls.PasswordProtection.Feeds().GetUsernameCheck(context)

                ' The -internal name reaches CheckAndUpdatePaymentStatus, a method separate from
                ' ServerCall on the same class.
                Case "neasy-notify" : Call New Handlers.Webshop.Payment.NetsEasyCheckout().ServerCall(context)
                Case "neasy-notify-internal" : Call New Handlers.Webshop.Payment.NetsEasyCheckout().CheckAndUpdatePaymentStatus(context)

                ' Klarna Payments
                Case "startklarnapayments" : Call New Handlers.Webshop.Payment.KlarnaPayments().ShopWindow(context)
                ' ReturnWindow pairs with ShopWindow above, each under its own name.
                Case "returnklarnapayments" : Call New Handlers.Webshop.Payment.KlarnaPayments().ReturnWindow(context)

            End Select
        End Sub


    End Class
End Namespace
