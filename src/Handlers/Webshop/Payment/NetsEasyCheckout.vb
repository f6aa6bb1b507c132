' Runs card checkout for webshop orders through the payment service's hosted payment page, and
' settles the payment result back onto the order. ShopWindow builds a payment request from the
' cart's temporary order and redirects the shopper to the hosted page. It stores the returned
' payment id on the order and registers a webhook carrying an HMAC token. Two entry points receive
' the result. CheckAndUpdatePaymentStatus reads a payment id from the query string, and ServerCall
' validates a webhook body against that token. Both use a shared per-order key to stop overlapping
' updates, mark the order paid, turn a temporary order into a final order and write a daily call
' log.
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Extensions
Imports System.Web

Imports System.Threading


Namespace Handlers.Webshop.Payment


    ''' <summary>
    ''' One instance serves one request; the only state shared between instances and threads is the
    ''' static order-key dictionary.
    ''' </summary>
    Public Class NetsEasyCheckout

        Structure Message
            Property Text As String
        End Structure


        ''' <summary>
        ''' Process-wide set of order guids currently being settled, used as a lock by both
        ''' CheckAndUpdatePaymentStatus and ServerCall. TryAdd succeeds only for the first caller,
        ''' and the Finally blocks remove the key again. The Boolean value is never read. The set
        ''' lives in memory only, so it guards calls within one process.
        ''' </summary>
        Private Shared InProcessOrderList As New Concurrent.ConcurrentDictionary(Of String, Boolean)

        Private _tNetsEasyCheckout As QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.NetsEasyCheckout = Nothing
        ''' <summary>
        ''' Lazily creates the payment settings object on first access and reuses it for the rest of
        ''' this handler's life, so every method reads the same merchant id, keys and test flag.
        ''' </summary>
        Protected Friend ReadOnly Property tNetsEasyCheckout() As QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.NetsEasyCheckout
            Get
                If _tNetsEasyCheckout Is Nothing Then
                    _tNetsEasyCheckout = New QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.NetsEasyCheckout
                End If
                Return _tNetsEasyCheckout
            End Get
        End Property

        Public ReadOnly Property IsInUse As Boolean
            Get
                ' The integration counts as configured only when a secret key is present; an empty
                ' key means it is not offered.
                Return (tNetsEasyCheckout.Secretkey.Length > 0)
            End Get
        End Property

        Public ReadOnly Property ScriptTag As String
            Get
                Dim htmlTag As String

                ' The Test flag switches between the test and live checkout script; the same flag
                ' picks the API base URL in every connector created below, so the script and the
                ' API always point at the same environment.
                If tNetsEasyCheckout.Test Then
                    htmlTag = "<script async src=""https://test.checkout.dibspayment.eu/v1/checkout.js?v=1""></script>"
                Else
                    htmlTag = "<script async src=""https://checkout.dibspayment.eu/v1/checkout.js?v=1""></script>"
                End If
                Return htmlTag
            End Get
        End Property

        Private _LanguageId As Integer = 0
        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal value As Integer)
                _LanguageId = value
            End Set
        End Property

        Private _IsMobile As Boolean = False
        Public Property IsMobile() As Boolean
            Get
                Return _IsMobile
            End Get
            Set(ByVal value As Boolean)
                _IsMobile = value
            End Set
        End Property

#Region "Private Sub"
        ''' <summary>
        ''' The HMAC key is the second argument and the hashed text is the first. The callers pass
        ''' "orderNumber=...|amount=..." as the key and secret key plus order guid as the text.
        ''' ShopWindow and ServerCall must therefore build both strings identically, or the webhook
        ''' check fails.
        ''' </summary>
        Private Function CreateAuthorizationToken(ByVal message As String, ByVal secret As String) As String
            Dim authorizationToken As String

            ' A Nothing key is treated as an empty key rather than failing inside GetBytes.
            secret = If(secret, "")
            ' ASCII encoding turns any non-ASCII character into '?', so keys or guids that differ
            ' only in such characters hash the same.
            Dim encoding As New System.Text.ASCIIEncoding()

            Dim keyByte As Byte() = encoding.GetBytes(secret)

            Dim messageBytes As Byte() = encoding.GetBytes(message)
            Using hmacsha256 As New System.Security.Cryptography.HMACSHA256(keyByte)

                Dim hashmessage As Byte() = hmacsha256.ComputeHash(messageBytes)

                ' The 32-byte SHA-256 digest gives 44 Base64 characters, including one '=' pad.
                ' Removing '+', '/' and '=' leaves a header-friendly token of about 40 characters,
                ' and the next step cuts it to 32.
                authorizationToken = Convert.ToBase64String(hashmessage)?.Replace("+", "").Replace("/", "").Replace("=", "")
                ' If stripping removed enough characters to leave 32 or fewer, the token is kept
                ' as it is.
                If authorizationToken?.Length > 32 Then
                    authorizationToken = authorizationToken.Substring(0, 32)
                End If
            End Using
            Return authorizationToken
        End Function

        ''' <summary>
        ''' Maps the internal language id to the locale appended to the hosted page URL. Unknown
        ''' ids, including 5 and 0, fall back to Swedish. For example, 3 gives "da-DK" and 5 gives
        ''' "sv-SE".
        ''' </summary>
        Private Function getLocale(languageId As Integer) As String
            Dim locale As String

            Select Case languageId
                Case 1
                    locale = "sv-SE"
                Case 2
                    locale = "nb-NO"
                Case 3
                    locale = "da-DK"
                Case 4
                    locale = "fi-FI"
                Case 6
                    locale = "en-GB"
                Case 7
                    locale = "de-DE"
                Case Else
                    locale = "sv-SE"

            End Select
            Return locale
        End Function

        ''' <summary>
        ''' Starts a payment for the current cart. It finds the temporary order whose guid equals
        ''' the cart guid and converts the total into one of the two accepted currencies. It then
        ''' builds the payment request with consumer data, order lines and a webhook, and redirects
        ''' either to the hosted page or back with ?error=2. stepNo records how far it got, so the
        ''' wrapped exception shows the failing step.
        ''' </summary>
        Protected Friend Sub ShopWindow(ByRef context As HttpContext)
            Dim stepNo As Integer = 0
            Try
                stepNo = 10
                Dim transactionId As String
                Dim tOrder = New QuasaDex.DataTypes.Webshop.Order()


                ' The cart guid doubles as the temporary order's guid. Without a matching
                ' temporary order the method returns without a redirect, leaving the caller's
                ' response as it is.
                transactionId = (New ShoppingCartHandler()).CartGuid(False)
                If Not tOrder.TempOrderList.Exists(Function(n) n.OrderGuid = transactionId) Then Return

                stepNo = 20
                tOrder = tOrder.TempOrderList.Find(Function(n) n.OrderGuid = transactionId)

                stepNo = 30
                ' From here on the order's language, not the handler's property, drives texts,
                ' product names, the return URL and the locale.
                _LanguageId = tOrder.LanguageId

                If context.Request.QueryString("ismobile") IsNot Nothing Then
                    ' The query value goes through VB's implicit string-to-Boolean conversion; a
                    ' value it cannot convert throws and surfaces as a step-30 error.
                    _IsMobile = context.Request.QueryString("ismobile")
                End If

                stepNo = 40
                Dim tSettings = New QuasaDex.DataTypes.Webshop.Settings(True)
                Dim tText = New TextsStandard With {.LanguageId = _LanguageId}

                stepNo = 50
                ' The charged amount always includes VAT. Freight and payment costs are not added
                ' here, so the order's PriceTotal and VatTotal must already contain them for the
                ' line items to sum to this total.
                Dim ordertotal As Double = tOrder.PriceTotal + tOrder.VatTotal
                Dim currencyDirection As String = tOrder.Currency
                Dim returnURL As String = (New ShoppingCartHandler With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}).URL_Checkout
                ' When the order is in a currency other than the shop's standard one, only SEK and
                ' EUR are kept, with the total scaled by the order's rate. Any other currency
                ' falls back to the standard currency and its unscaled total.
                If currencyDirection = tSettings.Currency_Standard Then
                Else
                    stepNo = 60
                    If currencyDirection = "SEK" Or currencyDirection = "EUR" Then
                        ordertotal *= tOrder.Rate
                    Else
                        currencyDirection = tSettings.Currency_Standard
                    End If
                End If

                stepNo = 70
                ' A currency still not SEK or EUR is recomputed from the standard-currency total
                ' into SEK. For example, with standard currency NOK and an order in NOK, the first
                ' block is skipped, this block converts the total, and the payment is made in SEK.
                If currencyDirection <> "SEK" And currencyDirection <> "EUR" Then
                    stepNo = 80
                    ordertotal = (New QuasaDex.DataTypes.Webshop.CurrencyRate()). _
                        ExchangeCalculation(tOrder.PriceTotal + tOrder.VatTotal, tSettings.Currency_Standard, "SEK")
                    currencyDirection = "SEK"
                End If

                stepNo = 90
                Dim createPayment = New Models.CreatePayment()
                ' MerchantId must be a whole number string; anything else throws here as a step-90
                ' error.
                createPayment.MerchantNumber = Integer.Parse(tNetsEasyCheckout.MerchantId)

                stepNo = 100
                Dim checkoutData = New Models.CheckoutData()
                checkoutData.Charge = True
                checkoutData.IntegrationType = "hostedPaymentPage"
                checkoutData.MerchantHandlesShippingCost = False
                ' The shopper returns to the checkout page with step=finished and the order guid,
                ' so the checkout page can pick up the same order afterwards.
                checkoutData.ReturnUrl = Functions3DG.URL.GetFullHost(True, True) & returnURL & "?step=finished&og=" & tOrder.OrderGuid
                checkoutData.TermsUrl = New Uri(Functions3DG.URL.GetFullHost(True, True) & "/terms.system.htm?l=" & tOrder.LanguageId).ToString()
                checkoutData.MerchantHandlesConsumerData = False

                stepNo = 110
                Dim consumerData = New Models.ConsumerData()
                consumerData.Email = tOrder.Mail
                consumerData.PrivatePerson = New Models.Person()
                consumerData.PrivatePerson.FirstName = tOrder.FirstName
                consumerData.PrivatePerson.LastName = tOrder.LastName
                consumerData.ShippingAddress = New Models.ShippingAddress()
                consumerData.ShippingAddress.AddressLine1 = tOrder.PostAdress1
                consumerData.ShippingAddress.AddressLine2 = tOrder.PostAdress2
                consumerData.ShippingAddress.City = tOrder.PostCity
                ' The order stores a country code that is converted to the three-letter form the
                ' consumer address takes.
                consumerData.ShippingAddress.Country = Models.ISOCountry.GetThreeLetterCode(tOrder.CountryCode)
                consumerData.ShippingAddress.PostalCode = tOrder.PostZip
                checkoutData.Consumer = consumerData

                createPayment.Checkout = checkoutData

                stepNo = 120
                ' The token ties the webhook to this order's guid, number and amount. ServerCall
                ' rebuilds it from the "og" and "on" query values and the amount in the
                ' notification, so the amount text produced here must match the notification's
                ' amount exactly.
                Dim authorizationToken As String = CreateAuthorizationToken(tNetsEasyCheckout.Secretkey + tOrder.OrderGuid,
                                                                        "orderNumber=" & tOrder.OrderNo & "|amount=" & ordertotal.ToNetsZeroDecimalFormat)

                stepNo = 130
                createPayment.Notifications = New Models.Notifications()
                createPayment.Notifications.WebHooks = New List(Of Models.WebHook)
                Dim hook = New Models.WebHook()
                hook.EventName = "payment.checkout.completed"
                ' The og and on query values are what ServerCall reads to rebuild the token, and
                ' the event name must stay "payment.checkout.completed" because ServerCall rejects
                ' any other.
                hook.Url = String.Format("{0}/neasy-notify.system.htm?og={1}&on={2}&event=payment.checkout.completed", Functions3DG.URL.GetFullHost(True, True), tOrder.OrderGuid, tOrder.OrderNo)

                hook.Authorization = authorizationToken
                createPayment.Notifications.WebHooks.Add(hook)

                stepNo = 140
                Dim orderdata = New Models.OrderData()
                orderdata.Amount = ordertotal.ToNetsZeroDecimalFormat
                orderdata.Currency = currencyDirection
                ' The order's own reference on the payment is the cart guid, which equals the
                ' order guid found above.
                orderdata.Reference = transactionId
                stepNo = 200

                ' Order lines are only sent when the payment currency is the shop's standard
                ' currency. After a conversion the per-line prices would not match the converted
                ' total, so only the amount is sent.
                If tSettings.Currency_Standard = currencyDirection Then
                    Dim orderlist = New List(Of Models.OrderItem)

                    For Each dbRow As QuasaDex.DataTypes.Webshop.ShoppingCart In tOrder.TempOrderDetailList
                        ' The product name is looked up in the order's language for each cart row.
                        Dim tProduct = New ProductHandler With {.ProductId = dbRow.ProductId, .LanguageId = _LanguageId}

                        Dim lineOrder = New Models.OrderItem()
                        lineOrder.Name = tProduct.Name
                        lineOrder.Reference = tProduct.ProductId
                        lineOrder.Quantity = dbRow.Amount
                        lineOrder.NetTotalAmount = dbRow.RowPrice.ToNetsZeroDecimalFormat
                        lineOrder.GrossTotalAmount = (dbRow.RowPrice + dbRow.RowVat).ToNetsZeroDecimalFormat
                        lineOrder.TaxAmount = (dbRow.RowVat).ToNetsZeroDecimalFormat
                        ' The rate is derived from the row amounts and guarded against a zero net
                        ' price. For example, RowPrice 80 and RowVat 20 give (20 / 80) * 100 = 25,
                        ' and RowPrice 0 gives 0.
                        lineOrder.TaxRate = (If(CDbl(dbRow.RowPrice) = 0, 0.0, (dbRow.RowVat / CDbl(dbRow.RowPrice)) * 100)).ToNetsZeroDecimalFormat
                        lineOrder.Unit = If(dbRow.Product.Unit.IsNullOrWhiteSpace, "PCS", dbRow.Product.Unit)
                        ' The unit price is the net row price spread over the quantity; a row with
                        ' Amount 0 would divide by zero.
                        lineOrder.UnitPrice = (dbRow.RowPrice / dbRow.Amount).ToNetsZeroDecimalFormat
                        orderlist.Add(lineOrder)
                        lineOrder = Nothing
                        tProduct = Nothing
                    Next
                    stepNo = 210
                    ' Freight and payment cost are stored including VAT, and this rate splits
                    ' them. It is 25 unless the settings check below passes and the per-country
                    ' VAT list has an entry for the order's country.
                    Dim vatRate As Double = 25
                    If tSettings.IsFunctionAllowed(26) Then
                        Dim vatpercountry As QuasaDex.DataTypes.Webshop.VatPerCountry = New QuasaDex.DataTypes.Webshop.VatPerCountry()
                        If vatpercountry.VatList.Exists(Function(n) n.Country = tOrder.Country) Then
                            vatRate = vatpercountry.VatList.Find(Function(n) n.Country = tOrder.Country).VAT
                        End If
                        vatpercountry = Nothing
                    End If
                    stepNo = 220
                    If tOrder.FreightCost > 0 Then
                        Dim freight As Models.OrderItem = New Models.OrderItem()
                        freight.Name = tText.Text(CType(0, Functions3DG.TextsStandardEnum.Standard), CType(147, Functions3DG.TextsStandardEnum.Webshop))
                        freight.Reference = "freight_1"
                        freight.Quantity = 1
                        ' The net part is gross divided by one plus the rate. For example,
                        ' FreightCost 125 at 25 gives net 100 and tax 25. UnitPrice equals the net
                        ' total because the quantity is 1.
                        freight.NetTotalAmount = (tOrder.FreightCost / (1 + (vatRate / 100))).ToNetsZeroDecimalFormat
                        freight.GrossTotalAmount = (tOrder.FreightCost).ToNetsZeroDecimalFormat
                        freight.TaxAmount = (tOrder.FreightCost - (tOrder.FreightCost / (1 + (vatRate / 100)))).ToNetsZeroDecimalFormat
                        freight.TaxRate = (vatRate).ToNetsZeroDecimalFormat
                        freight.Unit = "pcs"
                        freight.UnitPrice = (tOrder.FreightCost / (1 + (vatRate / 100))).ToNetsZeroDecimalFormat
                        orderlist.Add(freight)
                        freight = Nothing
                    End If
                    stepNo = 230
                    ' The payment cost becomes a separate line in the same way as freight, with
                    ' the same VAT rate and a fixed reference.
                    If tOrder.PaymentCost > 0 Then
                        Dim objpayment As Models.OrderItem = New Models.OrderItem()
                        objpayment.Name = tOrder.PaymentName
                        objpayment.Reference = "pay_1"
                        objpayment.Quantity = 1
                        objpayment.NetTotalAmount = (tOrder.PaymentCost / (1 + (vatRate / 100))).ToNetsZeroDecimalFormat
                        objpayment.GrossTotalAmount = (tOrder.PaymentCost).ToNetsZeroDecimalFormat
                        objpayment.TaxAmount = (tOrder.PaymentCost - (tOrder.PaymentCost / (1 + (vatRate / 100)))).ToNetsZeroDecimalFormat
                        objpayment.TaxRate = (vatRate).ToNetsZeroDecimalFormat
                        objpayment.Unit = "pcs"
                        objpayment.UnitPrice = (tOrder.PaymentCost / (1 + (vatRate / 100))).ToNetsZeroDecimalFormat
                        orderlist.Add(objpayment)
                        objpayment = Nothing
                    End If
                    orderdata.Items = orderlist
                End If
                stepNo = 240
                createPayment.Order = orderdata

                stepNo = 300
                Dim connector As Transport.IConnector
                connector = Transport.ConnectorFactory.Create(tNetsEasyCheckout.MerchantId, tNetsEasyCheckout.Secretkey, tNetsEasyCheckout.Checkoutkey, If(tNetsEasyCheckout.Test, Client.TestAPIBaseUrl, Client.APIBaseUrl))
                stepNo = 310
                Dim apiClient As New Client(connector)
                stepNo = 320
                Dim paymentGateway As NetsEasyAPI.Payment.IPayment
                paymentGateway = apiClient.NewPayment()

                stepNo = 330
                ' The request is sent synchronously; a transport failure throws and is reported as
                ' step 330.
                Dim response As Models.CreatePaymentResponse = paymentGateway.Create(createPayment)

                stepNo = 340
                If response.[Success] Then
                    ' Successfully created a Checkout session for the current order
                    stepNo = 350

                    ' The payment id is stored on the order's TransactCardtype and saved to the
                    ' temporary order. Both CheckAndUpdatePaymentStatus and ServerCall find the
                    ' order by this field, so it must be saved before the shopper can return.
                    tOrder.TransactCardtype = response.PaymentId
                    tOrder.TempSave()

                    stepNo = 360
                    ' Redirect with endResponse False followed by CompleteRequest ends the request
                    ' without aborting the thread, so the surrounding Try does not catch an abort
                    ' exception.
                    context.Response.Redirect(response.HostedPaymentPageUrl & "&language=" & getLocale(LanguageId), False)
                    context.ApplicationInstance.CompleteRequest()

                    stepNo = 370
                Else
                    ' On a rejected request the shopper goes back to the same URL with error=2,
                    ' and the created payment data is discarded.
                    context.Response.Redirect(Functions3DG.URL.GetFullRawURL(False, True) & "?error=2", False)
                    context.ApplicationInstance.CompleteRequest()
                    stepNo = 380
                End If

                tOrder = Nothing
                tSettings = Nothing

                connector = Nothing
                tText = Nothing
                createPayment = Nothing
            Catch ex As Exception
                ' Every failure is rethrown with the step number prefixed, keeping the original
                ' exception as the inner exception.
                Throw New Exception("Unable to start payment (Handlers.Webshop.Payment.Payson.ShopWindow) [" & stepNo & "] " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Settles an order from a payment id given in the "checkout" query value. It does this by
        ''' fetching the payment from the API, with no token check, so the result rests only on what
        ''' the API reports. It finds the order by payment id, holds the shared order key while
        ''' updating it and always writes a log entry in Finally.
        ''' </summary>
        Protected Friend Sub CheckAndUpdatePaymentStatus(ByRef context As HttpContext)
            Dim stepNo As Integer = 0
            Dim log As String = ""
            Dim logerror As String = ""
            Dim orderGuid As String = String.Empty
            Dim isLocked As Boolean = False

            Try
                stepNo = 10
                ' A missing query value is passed on as Nothing; the lookup then fails and ends in
                ' the payment retrieval exception.
                Dim paymentId As String = context.Request.QueryString("checkout")

                Dim connector As Transport.IConnector = Transport.ConnectorFactory.Create(tNetsEasyCheckout.MerchantId, tNetsEasyCheckout.Secretkey, tNetsEasyCheckout.Checkoutkey, If(tNetsEasyCheckout.Test, Client.TestAPIBaseUrl, Client.APIBaseUrl))
                stepNo = 20
                Dim apiClient As New Client(connector)
                Dim paymentGateway As NetsEasyAPI.Payment.IPayment = Nothing
                stepNo = 30
                paymentGateway = apiClient.NewPayment()

                stepNo = 40
                Dim tPaymentResponse As Models.Response.GetPaymentResponse = paymentGateway.GetPayment(paymentId)
                log &= "Collected data from Nets Easy checkout" & vbCrLf

                stepNo = 90
                If tPaymentResponse Is Nothing OrElse tPaymentResponse?.Success = False Then Throw New Exception("Unable process servercall, payment retrieval failed")

                stepNo = 100
                Dim tOrder = New QuasaDex.DataTypes.Webshop.Order()
                Dim isNewOrder As Boolean = True

                stepNo = 110
                ' The temporary orders are searched first; only if none carries this payment id is
                ' the final order list tried. A match there means the order already exists, and
                ' only its payment status is saved.
                If tOrder.TempOrderList.Exists(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId) Then
                    stepNo = 120
                    log &= "Found temporary order" & vbCrLf
                    tOrder = tOrder.TempOrderList.Find(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId)
                ElseIf tOrder.OrderList.Exists(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId) Then
                    stepNo = 130
                    isNewOrder = False
                    log &= "Found order" & vbCrLf
                    tOrder = tOrder.OrderList.Find(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId)
                Else
                    stepNo = 140
                    Throw New Exception("Unable process servercall, could not find order")
                End If

                ' The guid is copied out before locking so the Finally block can release the same
                ' key even when a later step throws.
                orderGuid = tOrder?.OrderGuid

                stepNo = 150
                ' The wait is bounded: one second, then up to ten more one-second tries to take
                ' the key. After about 11 seconds the call fails while the other call still holds
                ' it.
                isLocked = InProcessOrderList.TryAdd(orderGuid.Trim(), True)
                If Not isLocked Then
                    log &= "Order payment update in progress delaying.." & vbCrLf
                    Threading.Thread.Sleep(1000)
                    For i = 0 To 9
                        isLocked = InProcessOrderList.TryAdd(orderGuid.Trim(), True)
                        If isLocked Then Exit For
                        log &= "Order payment update still in progress delaying further 1 seconds.." & vbCrLf
                        Threading.Thread.Sleep(1000)
                    Next
                    If Not isLocked Then Throw New Exception("Unable process servercall, order payment update still in progress")
                End If

                stepNo = 160
                ' The order was looked up before the key was taken: a call that held it may have
                ' turned the temporary order into an order meanwhile.
                If isNewOrder AndAlso tOrder.OrderList.Exists(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId) Then
                    isNewOrder = False
                    tOrder = tOrder.OrderList.Find(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId)
                End If

                stepNo = 170
                log &= $"Order loaded [{tOrder.OrderGuid}]" & vbCrLf

                ' The payment type is trimmed and upper-cased, so " card" still counts as CARD.
                ' Card payments are marked paid only when fully charged. Other types are marked
                ' paid when fully charged or fully reserved, with a different transact status for
                ' each. A partial charge or reservation leaves both statuses unchanged.
                Select Case tPaymentResponse.Payment.PaymentDetails.PaymentType.Trim().ToUpper()
                    Case "CARD"
                        log &= "Payment method: CARD" & vbCrLf
                        ' OrderDetails.Amount is converted with CDbl before comparing, so both
                        ' sides are compared as doubles in the same minor units the API returns.
                        If tPaymentResponse.Payment.Summary.ChargedAmount = CDbl(tPaymentResponse.Payment.OrderDetails.Amount) Then
                            tOrder.TransactStatus = QuasaDex.DataTypes.Webshop.Order.tTransactStatus.NetsEasyCAPTURED
                            tOrder.PaymentStatus = QuasaDex.DataTypes.Webshop.Order.tPaymentStatus.Payed
                        End If
                    Case Else
                        log &= "Payment method: " & tPaymentResponse.Payment.PaymentDetails.PaymentType & vbCrLf
                        If tPaymentResponse.Payment.Summary.ChargedAmount = CDbl(tPaymentResponse.Payment.OrderDetails.Amount) Then
                            tOrder.TransactStatus = QuasaDex.DataTypes.Webshop.Order.tTransactStatus.NetsEasyCAPTURED
                            tOrder.PaymentStatus = QuasaDex.DataTypes.Webshop.Order.tPaymentStatus.Payed
                        ElseIf tPaymentResponse.Payment.Summary.ReservedAmount = CDbl(tPaymentResponse.Payment.OrderDetails.Amount) Then
                            tOrder.TransactStatus = QuasaDex.DataTypes.Webshop.Order.tTransactStatus.NetsEasyACCEPTED
                            tOrder.PaymentStatus = QuasaDex.DataTypes.Webshop.Order.tPaymentStatus.Payed
                        End If
                End Select
                stepNo = 180
                log &= "Time to save" & vbCrLf

                ' A temporary order is saved first so its new status persists even if the next
                ' steps fail. Only a paid temporary order is turned into a final order, and only
                ' then is the confirmation report sent to the shopper and the shop.
                If isNewOrder Then
                    stepNo = 200
                    tOrder.TempSave()
                    log &= "Temporary order saved" & vbCrLf

                    stepNo = 210
                    If tOrder.PaymentStatus = QuasaDex.DataTypes.Webshop.Order.tPaymentStatus.Payed Then
                        stepNo = 220
                        ' CreateOrder returns the final order, whose OrderId the confirmation
                        ' report needs.
                        tOrder = tOrder.CreateOrder()

                        log &= "Order created" & vbCrLf

                        stepNo = 250
                        Dim tReport = New Reports.Webshop.Order With {
                            .OrderId = tOrder.OrderId,
                            .LanguageId = tOrder.LanguageId,
                            .ReportType = Reports.Webshop.Order.tReportType.ConfirmationSend,
                            .SendToShop = True
                        }
                        tReport.CreateReport(False)
                        log &= "Confirmation sent" & vbCrLf
                    End If
                Else
                    stepNo = 300
                    ' An existing final order only gets its payment status saved; no second order
                    ' or confirmation is produced.
                    tOrder.SaveOrderPaymentstatus()

                    log &= "Order saved" & vbCrLf
                End If

                tOrder = Nothing


            Catch ex As Exception
                ' The error text is kept for the log file as well as thrown, because the log is
                ' written after the exception leaves the Try.
                logerror = $"Unable process servercall (Handlers.Webshop.Payment.NetsEasyCheckout.ServerCall) [{stepNo}] {ex.Message}"

                Throw New Exception($"Unable process servercall (Handlers.Webshop.Payment.NetsEasyCheckout.ServerCall) [{stepNo}] {ex.Message}", ex)
            Finally

                ' Runs on success and on failure. It releases the order key this call holds so
                ' that waiting calls can go on, then writes the call log.
                Try
                    'We are done with processing, let's make sure that we can accept new calls
                    If isLocked Then InProcessOrderList.TryRemove(orderGuid.Trim(), True)

                    'Let's try log this call even in case of error
                    stepNo = 1000
                    ' Logs go into a paymentlog folder under the site's base folder, which is
                    ' created on first use.
                    Dim path As String = System.Web.HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")

                    If System.IO.Directory.Exists(path) = False Then
                        System.IO.Directory.CreateDirectory(path)
                    End If

                    stepNo = 1100
                    ' Each entry starts with the local time, followed by the query values, the
                    ' step log, any error and the raw request body.
                    Dim logfile As String = Date.Now & vbCrLf
                    stepNo = 1110
                    logfile &= "== Nets Easy Checkout CheckAndUpdatePaymentStatus ==" & vbCrLf
                    logfile &= "== QSTRING ==" & vbCrLf
                    For Each key As String In context.Request.QueryString.Keys
                        logfile &= key & " = " & context.Request.QueryString.Item(key) & vbCrLf
                    Next

                    Dim requestdata As String = ""
                    ' The request body is read only for logging here, since this path takes its
                    ' input from the query string.
                    requestdata = (New IO.StreamReader(context.Request.InputStream)).ReadToEnd & vbCrLf

                    logfile &= "== LOG ==" & vbCrLf
                    logfile &= log
                    If logerror.Length > 0 Then
                        logfile &= "== ERROR ==" & vbCrLf
                        logfile &= logerror & vbCrLf
                    End If
                    If Not requestdata.IsNullOrWhiteSpace Then
                        logfile &= "== RAW REQUEST ==" & vbCrLf
                        logfile &= requestdata & vbCrLf
                    End If

                    stepNo = 1120
                    stepNo = 1130


                    logfile &= "####################################" & vbCrLf

                    stepNo = 1140
                    ' One file per calendar day; every call of that day is appended to it.
                    Dim filename As String = path & "NetsEasy_call_" & Date.Now.ToString("yyyyMMdd") & ".txt"

                    stepNo = 1150
                    ' Create is used for the first entry of the day and Append afterwards. The
                    ' Seek keeps writes at the end in either case.
                    Dim fs As New IO.FileStream(filename, If(IO.File.Exists(filename) = False, IO.FileMode.Create, IO.FileMode.Append), IO.FileAccess.Write)
                    Dim s As IO.StreamWriter
                    s = New IO.StreamWriter(fs)
                    s.BaseStream.Seek(0, IO.SeekOrigin.End)
                    s.WriteLine(logfile)
                    s.Close()

                Catch logEx As Exception

                End Try

            End Try
        End Sub

        ''' <summary>
        ''' Handles the webhook that ShopWindow registered. It checks the query values and takes the
        ''' order key before any API work. It parses the notification body and rebuilds the HMAC
        ''' token to compare with the Authorization header. Only then does it fetch the payment and
        ''' settle the order the same way CheckAndUpdatePaymentStatus does, logging the call in
        ''' Finally.
        ''' </summary>
        Protected Friend Sub ServerCall(ByRef context As HttpContext)
            Dim stepNo As Integer = 0
            Dim log As String = ""
            Dim logerror As String = ""
            Dim RawRequest As String = String.Empty
            Dim orderGuid As String = String.Empty
            Dim isLocked As Boolean = False

            Try
                stepNo = 10
                orderGuid = context.Request.QueryString("og")
                Dim orderNumber As String = context.Request.QueryString("on")
                Dim eventName As String = context.Request.QueryString("event")
                Dim authorizationTokenIn As String = context.Request.Headers.Item("Authorization")

                ' Requests without an order guid or with any other event name are rejected before
                ' the lock is taken, so they never block a real update.
                If orderGuid.IsNullOrWhiteSpace Or eventName.IsNullOrWhiteSpace Or eventName <> "payment.checkout.completed" Then Throw New Exception("Unable process servercall, invalid request")

                stepNo = 20
                ' Same bounded wait as in CheckAndUpdatePaymentStatus: about 11 seconds at most,
                ' then it fails. The key is the "og" query value, not the guid found on the order.
                isLocked = InProcessOrderList.TryAdd(orderGuid.Trim(), True)
                If Not isLocked Then
                    log &= "Order payment update in progress delaying.." & vbCrLf
                    Threading.Thread.Sleep(1000)
                    For i = 0 To 9
                        isLocked = InProcessOrderList.TryAdd(orderGuid.Trim(), True)
                        If isLocked Then Exit For
                        log &= "Order payment update still in progress delaying further 1 seconds.." & vbCrLf
                        Threading.Thread.Sleep(1000)
                    Next
                    If Not isLocked Then Throw New Exception("Unable process servercall, order payment update still in progress")
                End If

                stepNo = 30
                Dim connector As Transport.IConnector
                connector = Transport.ConnectorFactory.Create(tNetsEasyCheckout.MerchantId, tNetsEasyCheckout.Secretkey, tNetsEasyCheckout.Checkoutkey, If(tNetsEasyCheckout.Test, Client.TestAPIBaseUrl, Client.APIBaseUrl))
                stepNo = 40
                Dim apiClient As New Client(connector)
                Dim paymentGateway As NetsEasyAPI.Payment.IPayment = Nothing
                stepNo = 50
                paymentGateway = apiClient.NewPayment()

                stepNo = 60
                ' The body is kept in RawRequest so the Finally block can log it even when parsing
                ' or validation fails.
                RawRequest = New IO.StreamReader(context.Request.InputStream).ReadToEnd
                Dim notification As Models.Callbacks.CheckoutCompletedNotification = paymentGateway.ParsePaymentNotification(RawRequest)

                stepNo = 70

                ' The notification must carry a payment id and the same event name the webhook was
                ' registered with.
                If notification Is Nothing OrElse notification?.EventData?.PaymentId.IsNullOrWhiteSpace Or notification?.EventName <> "payment.checkout.completed" Then Throw New Exception("Unable process servercall, invalid request content")

                stepNo = 80
                ' The amount comes from the notification as sent, while ShopWindow used the
                ' formatted order total. The two must produce the same text for a genuine call to
                ' pass.
                Dim authorizationToken As String = CreateAuthorizationToken(tNetsEasyCheckout.Secretkey + orderGuid, "orderNumber=" & orderNumber & "|amount=" & notification.EventData.Order.Amount.Amount)

                stepNo = 90
                ' A missing Authorization header makes this comparison throw, so the call fails
                ' like any other validation failure.
                If Not authorizationTokenIn.Equals(authorizationToken) Then Throw New Exception("Unable process servercall, request validation failed")
                stepNo = 100
                ' The payment is fetched again from the API, so the stored status comes from the
                ' API's view of the payment rather than from the notification body.
                Dim tPaymentResponse As Models.Response.GetPaymentResponse = paymentGateway.GetPayment(notification?.EventData?.PaymentId)
                log &= "Collected data from Nets Easy checkout" & vbCrLf

                stepNo = 110
                If tPaymentResponse Is Nothing OrElse tPaymentResponse?.Success = False Then Throw New Exception("Unable process servercall, payment retrieval failed")

                stepNo = 120
                Dim tOrder = New QuasaDex.DataTypes.Webshop.Order()
                Dim isNewOrder As Boolean = True

                stepNo = 130
                If tOrder.TempOrderList.Exists(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId) Then
                    stepNo = 140
                    log &= "Found temporary order" & vbCrLf
                    tOrder = tOrder.TempOrderList.Find(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId)
                ElseIf tOrder.OrderList.Exists(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId) Then
                    stepNo = 150
                    isNewOrder = False
                    log &= "Found order" & vbCrLf
                    tOrder = tOrder.OrderList.Find(Function(n) n.TransactCardtype = tPaymentResponse.Payment.PaymentId)
                Else
                    stepNo = 160
                    Throw New Exception("Unable process servercall, could not find order")
                End If

                stepNo = 170
                log &= $"Order loaded [{tOrder.OrderGuid}]" & vbCrLf

                stepNo = 180
                ' Card payments are marked paid only when the charged amount equals the order
                ' amount. Other types are marked paid only when the reserved amount equals it.
                ' Anything partial leaves the order's statuses unchanged.
                Select Case tPaymentResponse.Payment.PaymentDetails.PaymentType.Trim().ToUpper()
                    Case "CARD"
                        log &= "Payment method: CARD" & vbCrLf
                        If tPaymentResponse.Payment.Summary.ChargedAmount = CDbl(tPaymentResponse.Payment.OrderDetails.Amount) Then
                            tOrder.TransactStatus = QuasaDex.DataTypes.Webshop.Order.tTransactStatus.NetsEasyCAPTURED
                            tOrder.PaymentStatus = QuasaDex.DataTypes.Webshop.Order.tPaymentStatus.Payed
                        End If
                    Case Else
                        log &= "Payment method: " & tPaymentResponse.Payment.PaymentDetails.PaymentType & vbCrLf
                        If tPaymentResponse.Payment.Summary.ReservedAmount = CDbl(tPaymentResponse.Payment.OrderDetails.Amount) Then
                            tOrder.TransactStatus = QuasaDex.DataTypes.Webshop.Order.tTransactStatus.NetsEasyACCEPTED
                            tOrder.PaymentStatus = QuasaDex.DataTypes.Webshop.Order.tPaymentStatus.Payed
                        End If
                End Select

                stepNo = 190
                log &= "Time to save" & vbCrLf

                ' A paid temporary order becomes a final order and triggers the confirmation. A
                ' later call for the same payment then finds the final order and only saves its
                ' status, so no second order or confirmation is created.
                If isNewOrder Then
                    stepNo = 200
                    tOrder.TempSave()
                    log &= "Temporary order saved" & vbCrLf

                    stepNo = 210
                    If tOrder.PaymentStatus = QuasaDex.DataTypes.Webshop.Order.tPaymentStatus.Payed Then
                        stepNo = 220
                        tOrder = tOrder.CreateOrder()

                        log &= "Order created" & vbCrLf

                        stepNo = 250
                        Dim tReport = New Reports.Webshop.Order With {
                            .OrderId = tOrder.OrderId,
                            .LanguageId = tOrder.LanguageId,
                            .ReportType = Reports.Webshop.Order.tReportType.ConfirmationSend,
                            .SendToShop = True
                        }
                        tReport.CreateReport(False)
                        log &= "Confirmation sent" & vbCrLf
                    End If
                Else
                    stepNo = 300
                    tOrder.SaveOrderPaymentstatus()

                    log &= "Order saved" & vbCrLf
                End If

                tOrder = Nothing

            Catch ex As Exception
                ' The logged error also carries the stack trace, which the rethrown message leaves
                ' out.
                logerror = $"Unable process servercall (Handlers.Webshop.Payment.NetsEasyCheckout.ServerCall) [{stepNo}] {ex.Message} {ex.StackTrace}"

                Throw New Exception($"Unable process servercall (Handlers.Webshop.Payment.NetsEasyCheckout.ServerCall) [{stepNo}] {ex.Message}", ex)
            Finally

                ' Any failure while releasing the key or writing the log is swallowed, so the
                ' exception from the main block is the one that propagates.
                Try
                    'We are done with processing, let's make sure that we can accept new calls
                    If isLocked Then InProcessOrderList.TryRemove(orderGuid.Trim(), True)

                    'Let's try log this call even in case of error
                    stepNo = 1000
                    Dim path As String = System.Web.HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")

                    If System.IO.Directory.Exists(path) = False Then
                        System.IO.Directory.CreateDirectory(path)
                    End If

                    stepNo = 1100
                    Dim logfile As String = Date.Now & vbCrLf
                    stepNo = 1110
                    logfile &= "== Nets Easy Checkout ServerCall ==" & vbCrLf
                    logfile &= "== QSTRING ==" & vbCrLf
                    For Each key As String In context.Request.QueryString.Keys
                        logfile &= key & " = " & context.Request.QueryString.Item(key) & vbCrLf
                    Next

                    ' The body already read for parsing is reused here, since the input stream has
                    ' been consumed.
                    Dim requestdata As String = RawRequest & vbCrLf

                    logfile &= "== LOG ==" & vbCrLf
                    logfile &= log
                    If logerror.Length > 0 Then
                        logfile &= "== ERROR ==" & vbCrLf
                        logfile &= logerror & vbCrLf
                    End If
                    If Not requestdata.IsNullOrWhiteSpace Then
                        logfile &= "== RAW REQUEST ==" & vbCrLf
                        logfile &= requestdata & vbCrLf
                    End If

                    stepNo = 1120
                    stepNo = 1130


                    logfile &= "####################################" & vbCrLf

                    stepNo = 1140
                    ' Both entry points write to the same daily file, told apart by the header
                    ' line of each entry.
                    Dim filename As String = path & "NetsEasy_call_" & Date.Now.ToString("yyyyMMdd") & ".txt"

                    stepNo = 1150
                    ' The file opens in Create mode for the first entry of the day and Append mode
                    ' after that; concurrent calls can collide on it, and the swallowed exception
                    ' then drops that entry.
                    Dim fs As New IO.FileStream(filename, If(IO.File.Exists(filename) = False, IO.FileMode.Create, IO.FileMode.Append), IO.FileAccess.Write)
                    Dim s As IO.StreamWriter
                    s = New IO.StreamWriter(fs)
                    s.BaseStream.Seek(0, IO.SeekOrigin.End)
                    s.WriteLine(logfile)
                    s.Close()

                Catch logEx As Exception
                End Try

            End Try
        End Sub
#End Region

        Public Sub New()


        End Sub
    End Class


End Namespace
