' Builds and processes Klarna Payments checkout pages for the webshop's temporary orders.
' GetKlarnaCreateOrderRequest turns a temp order into a Klarna PaymentOrder with purchase country,
' currency, order lines and totals. CreatePaymentSession and ReturnWindow both send that request
' to Klarna. ShopWindow writes a page that loads the Klarna script with a client token for the
' order's stored session and authorizes the payment in the browser, then posts to the return page.
' ReturnWindow turns the authorization token into a Klarna order, finalizes the shop order and
' redirects. The settings, language and mobile flag live on the instance, so set LanguageId and
' IsMobile before building a request.
Imports Klarna.Rest.Core.Model
Imports System.IO
Imports System.Web
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment
Public Class KlarnaPayments
    Public Structure Message
        Public Property Text As String
    End Structure

    ''' <summary>
    ''' Read by getLocale and by the checkout URLs built in ReturnWindow and
    ''' GetKlarnaCreateOrderRequest; ShopWindow and ReturnWindow overwrite it with the temp order's
    ''' language.
    ''' </summary>
    Private _LanguageId As Integer = 0

    Property LanguageId As Integer
        Get
            Return _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property

    ''' <summary>
    ''' Created on first access and then reused, so Eid, Key and UseBetaTestServer come from the
    ''' same settings object on every call of this instance.
    ''' </summary>
    Private _tKlarnaPayments As DataTypes.Webshop.PaymenttypesCustomer.Settings.KlarnaPayments = Nothing
    Protected Friend ReadOnly Property tKlarnaPayments As DataTypes.Webshop.PaymenttypesCustomer.Settings.KlarnaPayments
        Get
            If _tKlarnaPayments Is Nothing Then
                _tKlarnaPayments = New DataTypes.Webshop.PaymenttypesCustomer.Settings.KlarnaPayments
            End If

            Return _tKlarnaPayments
        End Get
    End Property

    Protected Enum tUseCountry
        None = 0
        Sweden = 1
        Norway = 2
        Finland = 3
        Denmark = 4
    End Enum

    ''' <summary>
    ''' Only one member exists, and getLocale answers any other value with the same default locale.
    ''' </summary>
    Private Enum typeLocale
        PaymentMethodWidget = 0
    End Enum

    ''' <summary>
    ''' A non-empty Eid is the only test, and it gates both widgets and ShopWindow.
    ''' </summary>
    Public ReadOnly Property IsInUse As Boolean
        Get
            If tKlarnaPayments.Eid.Length <= 0 Then
                Return False
            End If

            Return True
        End Get
    End Property

    Public Shared ReadOnly Property ScriptTag As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Set only by CreatePaymentSession when an exception is caught there.
    ''' </summary>
    Private _KlarnaError As String = ""

    Public ReadOnly Property KlarnaError As String
        Get
            Return _KlarnaError
        End Get
    End Property

    ''' <summary>
    ''' Filled together with _KlarnaClientToken from the credit session response in
    ''' CreatePaymentSession.
    ''' </summary>
    Private _KlarnaSessionID As String = Nothing
    Public ReadOnly Property SessionId As String
        Get
            Return _KlarnaSessionID
        End Get
    End Property

    Private _KlarnaClientToken As String = Nothing

    Public ReadOnly Property ClientToken As String
        Get
            Return _KlarnaClientToken
        End Get
    End Property

    ''' <summary>
    ''' Playground is chosen whenever UseBetaTestServer is True; otherwise the Live environment is
    ''' used.
    ''' </summary>
    Private ReadOnly Property KlarnaEnvironment() As Global.Klarna.Rest.Core.Common.KlarnaEnvironment
        Get
            If Not tKlarnaPayments Is Nothing And tKlarnaPayments.UseBetaTestServer = False Then
                Return Global.Klarna.Rest.Core.Common.KlarnaEnvironment.Live
            Else
                Return Global.Klarna.Rest.Core.Common.KlarnaEnvironment.Playground
            End If
        End Get
    End Property

    ''' <summary>
    ''' Created on first access; its Currency_Standard is the base currency for rate lookups and
    ''' decides whether GrandTotal is converted.
    ''' </summary>
    Private _SettingsWebshop As DataTypes.Webshop.Settings = Nothing
    Protected ReadOnly Property SettingsWebshop As DataTypes.Webshop.Settings
        Get
            If _SettingsWebshop Is Nothing Then
                _SettingsWebshop = New DataTypes.Webshop.Settings(True)
            End If
            Return _SettingsWebshop
        End Get
    End Property

    ''' <summary>
    ''' Uses the instance LanguageId, not the order's. For example LanguageId 2 gives "nb-NO", 7
    ''' gives "de-DE", and 0, 5 or any unlisted id falls back to "sv-SE", as do 1 and 3.
    ''' </summary>
    Private Function getLocale(type As typeLocale) As String

        Select Case type

            Case typeLocale.PaymentMethodWidget
                Select Case LanguageId
                    Case 1
                        Return "sv-SE"
                    Case 2
                        Return "nb-NO"
                    Case 3
                        Return "sv-SE"
                    Case 4
                        Return "fi-FI"
                    Case 6
                        Return "en-SE"
                    Case 7
                        Return "de-DE"
                    Case Else
                        Return "sv-SE"
                End Select

            Case Else
                Return "sv-SE"
        End Select
    End Function

    ''' <summary>
    ''' Returns only the opening container div when Klarna is in use, an empty string otherwise; the
    ''' price argument does not affect the markup.
    ''' </summary>
    Protected Friend ReadOnly Property GetPayLaterWidget(price As Double) As String
        Get
            Try
                If IsInUse = True Then
                    Return $"<div id=""klarna-payments-paylater-container"">"
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return "<div class=""obs"">" & ex.Message & "</div>"
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Renders the payment category widget for a client token the caller already holds; unlike
    ''' ShopWindow it only loads the form and never authorizes. Exceptions are returned as an "obs"
    ''' div instead of being thrown.
    ''' </summary>
    Protected Friend ReadOnly Property GetPaymentPageWidget(tOrder As DataTypes.Webshop.Order, clientToken As String) As String
        Get
            Try
                If IsInUse = True Then
                    Dim method As String

                    ' Payment method 19 maps to Klarna's "pay_later" category; every other value
                    ' gets "pay_over_time". ShopWindow uses the same mapping.
                    If tOrder.Payment = 19 Then
                        method = "pay_later"
                    Else
                        method = "pay_over_time"
                    End If


                    ' The callback is defined before the async library tag so the Klarna library
                    ' can call window.klarnaAsyncCallback once it has loaded, then init with the
                    ' token and load into the container div.
                    Return "<script>" & vbCrLf &
                        "window.klarnaAsyncCallback = function () {" & vbCrLf &
                        " Klarna.Payments.init({ " & vbCrLf &
                        " client_token: '" & clientToken & "'" & vbCrLf &
                        "});" &
                        "Klarna.Payments.load({
                    container: '#klarna-payments-container',
                    payment_method_category: '" & method & "'
                },
                function(res) {
                    console.log(res);
                    
                    if (res.show_form) {
                       
                    }
                }
            );};" &
                        "</script>" & vbCrLf &
                        "<script src=""https://x.klarnacdn.net/kp/lib/v1/api.js"" async></script>" &
                        "<div id=""klarna-payments-container""></div>" & vbCrLf
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return "<div class=""obs"">" & ex.Message & "</div>"
            End Try
        End Get
    End Property

#Region "Klarna API"

    ''' <summary>
    ''' Looks up an existing credit session by id and returns its client token. The position marker
    ''' in the wrapped message shows whether the client setup (10) or the session fetch (20) failed.
    ''' </summary>
    Protected Friend Function GetClientToken(sessionId As String) As String
        Dim CurrentPosition As Integer = 0
        Try
            CurrentPosition = 10
            Dim klarna As New Global.Klarna.Rest.Core.Klarna(tKlarnaPayments.Eid, tKlarnaPayments.Key, KlarnaEnvironment, "")
            CurrentPosition = 20
            ' Blocks the request thread on the async call; a failure surfaces as an
            ' AggregateException, whose message goes into the rethrown text.
            Dim PaymentSession = Task.Run(Function() klarna.Payment.GetCreditSession(sessionId)).Result

            Return PaymentSession.ClientToken

        Catch ex As Exception
            Throw New Exception("Unable to retrieve Klarna payments session [" & CurrentPosition & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens a Klarna Payments credit session for the temp order, with the amounts and lines of
    ''' GetKlarnaCreateOrderRequest, and keeps its id and client token. Returns False when no request
    ''' can be built or Klarna refuses; the reason is then in KlarnaError.
    ''' </summary>
    Protected Friend Function CreatePaymentSession(tOrder As DataTypes.Webshop.Order) As Boolean
        Try
            Dim data As PaymentOrder = GetKlarnaCreateOrderRequest(tOrder)
            ' No request is built for unsupported countries; False is returned without setting
            ' KlarnaError.
            If data Is Nothing Then Return False
            Dim klarna As New Global.Klarna.Rest.Core.Klarna(tKlarnaPayments.Eid, tKlarnaPayments.Key, KlarnaEnvironment, "")
            ' Only country, currency, locale, totals and order lines are copied into the session;
            ' the request's addresses, merchant URLs and reference stay out of it.
            Dim session As New PaymentCreditSession With {.PurchaseCountry = data.PurchaseCountry, .PurchaseCurrency = data.PurchaseCurrency, .Locale = data.Locale, .OrderAmount = data.OrderAmount, .OrderTaxAmount = data.OrderTaxAmount, .OrderLines = data.OrderLines}
            Dim response = Task.Run(Function() klarna.Payment.CreateCreditSession(session)).Result
            _KlarnaSessionID = response.SessionId
            _KlarnaClientToken = response.ClientToken
            ' A session counts as created only when Klarna returned a non-empty session id.
            Return Not String.IsNullOrEmpty(_KlarnaSessionID)
        Catch ex As Exception
            _KlarnaError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Start Payment"


    ''' <summary>
    ''' Passed to ShoppingCartHandler when checkout URLs are built; ShopWindow takes it from the
    ''' query string, ReturnWindow from the domain list.
    ''' </summary>
    Private _IsMobile As Boolean = False
    Public Property IsMobile As Boolean
        Get
            Return _IsMobile
        End Get
        Set(value As Boolean)
            _IsMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the payment start page for the visitor's current cart. It finds the temp order by the
    ''' cart guid, gets a client token for the session id stored on the order, and emits script that
    ''' loads and authorizes the Klarna form. It then posts to the return page with status success
    ''' or failed. Failures are rethrown with a position marker, and the finally block always
    ''' appends a request log.
    ''' </summary>
    Protected Friend Sub ShopWindow(ByRef context As HttpContext)

        Dim CurrentPosition As Integer = 0
        Dim Log As String = ""
        Dim errtext As String = ""

        Try
            CurrentPosition = 10
            If IsInUse = False Then
                Throw New Exception("Klarna payments is not in use for shop!")
            End If

            Dim tOrder As New DataTypes.Webshop.Order
            Dim orderGuid As String = New Handlers.Webshop.ShoppingCartHandler().CartGuid(False)
            ' With no temp order for this cart the sub ends without writing a page; the finally
            ' block still logs the call.
            If tOrder.TempOrderList.Exists(Function(n As DataTypes.Webshop.Order) n.OrderGuid = orderGuid) = False Then
                Exit Sub
            End If
            CurrentPosition = 20
            tOrder = tOrder.TempOrderList.Find(Function(n As DataTypes.Webshop.Order) n.OrderGuid = orderGuid)

            CurrentPosition = 30

            ' Locale and checkout links follow the order's language rather than any value set on
            ' the instance before the call.
            _LanguageId = tOrder.LanguageId

            If context.Request.QueryString("ismobile") IsNot Nothing Then
                ' CBool accepts values such as "true", "false" or "1"; any other text throws and
                ' is reported with position 30.
                _IsMobile = CBool(context.Request.QueryString("ismobile"))
            End If

            CurrentPosition = 40

            Dim Settings As New DataTypes.Webshop.Settings(True)

            CurrentPosition = 50
            Log &= "Klarna payment shopwindow for Order :" & tOrder?.OrderGuid & vbCrLf

            ' The order must already hold a Klarna session id; a fresh client token is fetched for
            ' it on every page load.
            If String.IsNullOrWhiteSpace(tOrder.KlarnaPaymentsSessionId) Then
                Throw New Exception("Invalid payment session!")
            End If

            Dim clientToken As String = Me.GetClientToken(tOrder.KlarnaPaymentsSessionId)
            CurrentPosition = 55
            If String.IsNullOrWhiteSpace(clientToken) Then
                Throw New Exception("Invalid payment session!")
            End If

            Log &= "Klarna payment session id :" & tOrder.KlarnaPaymentsSessionId & vbCrLf

            Dim method As String

            If tOrder.Payment = 19 Then
                method = "pay_later"
            Else
                method = "pay_over_time"
            End If

            Log &= "Klarna payment method :" & method & vbCrLf

            CurrentPosition = 60


            context.Response.Write("<html>" & vbCrLf)
            context.Response.Write("<head>" & vbCrLf)
            context.Response.Write("<title>Start payment</title>" & vbCrLf)
            context.Response.Write("</head>" & vbCrLf)
            context.Response.Write("<body>" & vbCrLf)


            CurrentPosition = 70

            ' The library is written before the callback script, unlike GetPaymentPageWidget.
            Dim script As String = "<script src=""https://x.klarnacdn.net/kp/lib/v1/api.js"" async></script>"
            context.Response.Write(script & vbCrLf)

            CurrentPosition = 80

            Dim init As String = "<script>" & vbCrLf

            init &= "window.klarnaAsyncCallback = function () {" & vbCrLf
            init &= " Klarna.Payments.init({ " & vbCrLf
            init &= " client_token: '" & clientToken & "'" & vbCrLf & "});" & vbCrLf

            ' When load reports show_form, placeOrder runs right away and opens Klarna's authorize
            ' step without further clicks. An approved result appends the authorization token to
            ' the success form's action and posts it; anything else posts the failure form.
            init &= "Klarna.Payments.load({
                    container: '#klarna-payments-container',
                    payment_method_category: '" & method & "'
                },
                function(res) {
                    console.log(res);
                    
                    if (res.show_form) {
                       placeOrder();
                    }
                }
            );};" &
                    vbCrLf & vbCrLf & "                      function placeOrder() {
            Klarna.Payments.authorize({
                    payment_method_category: '" & method & "'
                },
                {},
                function(res) {
                    console.log(res);
                    
                    if (res.approved) {
                        document.paymentform.action = document.paymentform.action  + '&authorization_token=' + res.authorization_token;
                        document.paymentform.submit();
                    }
                    else{
                        document.paymentfailureform.submit();
                    }
                }
            );
        }"

            init &= "</script>" & vbCrLf

            context.Response.Write(init & vbCrLf)

            CurrentPosition = 100
            context.Response.Write("<div id=""klarna-payments-container""></div>" & vbCrLf)


            ' Both forms post to the same return page with the order guid; only the status
            ' parameter differs, and ReturnWindow reads og, status and authorization_token from
            ' the query string.
            Dim url As String = Functions3DG.URL.GetFullHost(True, True) & "/returnklarnapayments.system.htm?og=" & tOrder.OrderGuid
            context.Response.Write("<form id=""starthbform"" name=""paymentform"" method=""post"" action=""" & url & "&status=success"">" & vbCrLf)
            context.Response.Write("</form>" & vbCrLf)

            CurrentPosition = 200

            url &= "&status=failed"
            context.Response.Write("<form id=""starthbform"" name=""paymentfailureform"" method=""post"" action=""" & url & """>" & vbCrLf)
            context.Response.Write("</form>" & vbCrLf)

            CurrentPosition = 250
            context.Response.Write("</body>" & vbCrLf)
            context.Response.Write("</html>" & vbCrLf)

            tOrder = Nothing

            Return


        Catch ex As Exception
            ' Kept so the finally block can write the error into the log even though the exception
            ' is rethrown.
            errtext = String.Format("Unable to start payment (Handlers.Webshop.Payment.KlarnaPayments.ShopWindow) [{0}] {1}", CurrentPosition, ex.Message)
            Throw New Exception("Unable to start payment (Handlers.Webshop.Payment.KlarnaPayments.ShopWindow) [" & CurrentPosition & "] " & ex.Message, ex)
        Finally
            ' Appends one log block per call to a daily file under the paymentlog folder. Any
            ' exception while logging is swallowed, so logging cannot replace the original
            ' exception or break a successful page.
            Try
                CurrentPosition = 1000
                Dim path As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                If Not IO.Directory.Exists(path) Then
                    IO.Directory.CreateDirectory(path)
                End If

                CurrentPosition = 1100
                Dim hbLog As String = Now & vbCrLf

                CurrentPosition = 1110
                ' Rewinds the request body so it can be read in full even if something earlier
                ' already consumed it; "&" is turned into line breaks so each posted pair gets its
                ' own line.
                context.Request.InputStream.Position = 0
                hbLog &= "== CONTENT ==" & vbCrLf
                hbLog &= New StreamReader(context.Request.InputStream).ReadToEnd.Replace("&", vbCrLf) & vbCrLf

                hbLog &= "== FORM ==" & vbCrLf
                For Each itm As String In context.Request.Form.Keys
                    hbLog &= itm & " = " & context.Request.Form(itm) & vbCrLf
                Next

                hbLog &= "== QSTRING ==" & vbCrLf
                For Each itm As String In context.Request.QueryString.Keys
                    hbLog &= itm & " = " & context.Request.QueryString(itm) & vbCrLf
                Next

                hbLog &= "== LOG ==" & vbCrLf
                hbLog &= Log

                If errtext.Length > 0 Then
                    hbLog &= "== ERROR ==" & vbCrLf
                    hbLog &= errtext & vbCrLf
                End If

                CurrentPosition = 1120

                CurrentPosition = 1130
                hbLog &= "####################################" & vbCrLf
                CurrentPosition = 1140
                ' One file per day, for example klarnapayments_call_ followed by the yyyyMMdd
                ' date, shared by ShopWindow and ReturnWindow.
                Dim file As String = path & "klarnapayments_call_" & Now.ToString("yyyyMMdd") & ".txt"
                CurrentPosition = 1150
                ' A new file is created on the first call of the day; later calls append to it.
                Dim fs As New IO.FileStream(file, If(IO.File.Exists(file) = False, IO.FileMode.Create, IO.FileMode.Append), IO.FileAccess.Write)
                Dim ws As New StreamWriter(fs)
                ws.BaseStream.Seek(0, SeekOrigin.End)
                ws.WriteLine(hbLog)
                ws.Close()

            Catch exx As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Handles the post from the page written by ShopWindow. On success with an authorization token
    ''' it creates the Klarna order, marks the temp order paid, creates the shop order, sends the
    ''' confirmation and redirects to Klarna's redirect URL. Every other outcome redirects back to
    ''' checkout. It logs to the same daily file as ShopWindow.
    ''' </summary>
    Protected Friend Sub ReturnWindow(ByRef context As HttpContext)
        Dim CurrentPosition As Integer = 0
        Dim Log As String = ""
        Dim errtext As String = ""
        Try
            CurrentPosition = 10
            ' Without a status there is no branch to take, so the call fails early and the failure
            ' is logged.
            If context.Request.QueryString("status") Is Nothing OrElse context.Request.QueryString("status").ToString.Length = 0 Then
                Throw New Exception("Param missing or empty")
            End If
            CurrentPosition = 20
            Dim url As String = ""

            CurrentPosition = 30

            Dim orderguid As String = context.Request.QueryString("og")

            ' The mobile flag comes from the domain entry matching the current host, not from the
            ' query string as in ShopWindow. A host missing from the list counts as not mobile.
            _IsMobile = If(New DataTypes.Site.Domains().dnl.Find(Function(n As DataTypes.Site.Domains) n.Domain = Functions3DG.URL.GetFullHost(False, False))?.Mobile, False)

            CurrentPosition = 50
            ' The order is looked up again for its language; an unknown guid throws here and is
            ' reported with position 50.
            Dim tOrder As DataTypes.Webshop.Order = New DataTypes.Webshop.Order().TempOrderList.Find(Function(n As DataTypes.Webshop.Order) n.OrderGuid = orderguid)
            _LanguageId = New DataTypes.Webshop.Order().TempOrderList.Find(Function(n As DataTypes.Webshop.Order) n.OrderGuid = orderguid).LanguageId

            If context.Request.QueryString("status").ToString.ToLower = "success" Then
                CurrentPosition = 100

                ' With status success but no token, url stays empty and the check after the branch
                ' throws "Missing URL for redirect."
                If Not context.Request.QueryString("authorization_token") Is Nothing AndAlso
                    context.Request.QueryString("authorization_token").ToString.Length > 0 Then

                    CurrentPosition = 110
                    Dim token As String = context.Request.QueryString("authorization_token").ToString
                    Dim klarna As New Global.Klarna.Rest.Core.Klarna(tKlarnaPayments.Eid, tKlarnaPayments.Key, KlarnaEnvironment, "")

                    Dim slask As New Global.Klarna.Rest.Core.Model.PaymentOrder

                    CurrentPosition = 120
                    ' The request is rebuilt from the temp order rather than reused from the
                    ' session, and building it can set the order's currency and rate to the
                    ' country's currency.
                    slask = GetKlarnaCreateOrderRequest(tOrder)

                    CurrentPosition = 130
                    Dim path As String = HttpContext.Current.Server.MapPath(New Functions.Files().Folder_Webshop)
                    Log &= "Create order request : " & Newtonsoft.Json.JsonConvert.SerializeObject(slask) & vbCrLf

                    CurrentPosition = 140
                    ' The authorization token from the browser is exchanged for a Klarna order;
                    ' both request and response are serialized into the log.
                    Dim orderResponse = Task.Run(Function() klarna.Payment.CreateOrder(token, slask)).Result

                    CurrentPosition = 150
                    Log &= "Create order response : " & Newtonsoft.Json.JsonConvert.SerializeObject(orderResponse) & vbCrLf

                    CurrentPosition = 160
                    ' The order is finalized only with a response, a non-blank redirect URL and a
                    ' fraud status of exactly "ACCEPTED"; a pending or rejected status sends the
                    ' buyer back to checkout.
                    If Not orderResponse Is Nothing And Not String.IsNullOrEmpty(orderResponse.RedirectUrl?.Trim()) And orderResponse.FraudStatus = "ACCEPTED" Then
                        CurrentPosition = 170
                        tOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
                        ' The Klarna order id is stored in TransactCardtype.
                        tOrder.TransactCardtype = orderResponse.OrderId
                        tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.KlarnaReservationAccepted

                        url = orderResponse.RedirectUrl

                        ' The temp order is saved with the paid status before CreateOrder runs, so
                        ' the created order carries the payment fields set just above.
                        tOrder.TempSave()
                        CurrentPosition = 180
                        Log &= "Temp order saved created" & vbCrLf

                        'create order automatically
                        tOrder.CreateOrder()
                        CurrentPosition = 190
                        Log &= "Order created" & vbCrLf

                        CurrentPosition = 200
                        'Create report and send confirmation to shop
                        Dim r As New Reports.Webshop.Order
                        ' Sends the order confirmation report to the shop for the order id that
                        ' CreateOrder has set.
                        With r
                            .OrderId = tOrder.OrderId
                            .LanguageId = tOrder.LanguageId
                            .ReportType = Reports.Webshop.Order.tReportType.ConfirmationSend
                            .SendToShop = True
                            .CreateReport(False)
                        End With

                        CurrentPosition = 210
                        Log &= "Confirmation sent" & vbCrLf


                    Else
                        CurrentPosition = 250

                        ' Fallback to the checkout page in the order's language and with the
                        ' mobile flag resolved above.
                        Dim shoppingcarthandler As New Handlers.Webshop.ShoppingCartHandler() With {
                            .LanguageId = _LanguageId,
                            .IsMobile = _IsMobile
                        }
                        url = Functions3DG.URL.GetFullHost(True, True) & shoppingcarthandler.URL_Checkout.Replace("~", "")


                    End If
                End If

                CurrentPosition = 260
            Else
                'Failure
                CurrentPosition = 270
                ' The failure branch also goes back to the localized checkout page.
                _LanguageId = New DataTypes.Webshop.Order().TempOrderList.Find(Function(n As DataTypes.Webshop.Order) n.OrderGuid = orderguid).LanguageId

                Dim shoppingcarthandler As New Handlers.Webshop.ShoppingCartHandler() With {
                    .LanguageId = _LanguageId,
                    .IsMobile = _IsMobile
                }
                url = Functions3DG.URL.GetFullHost(True, True) & shoppingcarthandler.URL_Checkout.Replace("~", "")
            End If
            CurrentPosition = 280
            If url.Length = 0 Then
                Throw New Exception("Missing URL for redirect.")
            End If

            CurrentPosition = 290

            context.Response.Write("<html>" & vbCrLf)
            context.Response.Write("<head>" & vbCrLf)
            context.Response.Write("<title>Return from payment</title>" & vbCrLf)
            context.Response.Write("</head>" & vbCrLf)
            context.Response.Write("<body>" & vbCrLf)

            context.Response.Write("<script type=""text/javascript"">" & vbCrLf)
            ' The page redirects after 1500 ms; the link below is for browsers that do not run the
            ' script.
            context.Response.Write("setTimeout(function(){ window.location='" & url & "';},1500);" & vbCrLf)
            context.Response.Write("</script>" & vbCrLf)
            Dim ts As New DataTypes.TextsStandard() With {
                .LanguageId = _LanguageId
            }
            context.Response.Write("<a href=""" & url & """>" & ts.Text(Functions3DG.TextsStandardEnum.Standard.BackToCheckOut, Functions3DG.TextsStandardEnum.Webshop.Webshop) & "</a>" & vbCrLf)

            context.Response.Write("</body>" & vbCrLf)
            context.Response.Write("</html>" & vbCrLf)
            CurrentPosition = 290

            Exit Sub


        Catch ex As Exception
            ' The stack trace is kept for the log only; the rethrown message carries the raw URL
            ' and position marker instead.
            errtext = String.Format("Unable to redirect after payment (Handlers.Webshop.Payment.KlarnaPayments.ReturnWindow) [{0}] {1} {2}", CurrentPosition, ex.Message, ex.StackTrace)
            Throw New Exception("Unable to redirect after payment (Handlers.Webshop.Payment.KlarnaPayments.ReturnWindow) [" & Functions3DG.URL.GetFullRawURL(True, True) & "] [" & CurrentPosition & "] " & ex.Message, ex)
        Finally
            ' Same logging as ShopWindow, into the same daily file; logging errors are swallowed.
            Try
                CurrentPosition = 1000
                Dim path As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                If Not IO.Directory.Exists(path) Then
                    IO.Directory.CreateDirectory(path)
                End If

                CurrentPosition = 1100
                Dim klarnapaymentsLog As String = Now & vbCrLf

                CurrentPosition = 1110
                context.Request.InputStream.Position = 0
                klarnapaymentsLog &= "== CONTENT ==" & vbCrLf
                klarnapaymentsLog &= New StreamReader(context.Request.InputStream).ReadToEnd.Replace("&", vbCrLf) & vbCrLf

                klarnapaymentsLog &= "== FORM ==" & vbCrLf
                For Each itm As String In context.Request.Form.Keys
                    klarnapaymentsLog &= itm & " = " & context.Request.Form(itm) & vbCrLf
                Next

                klarnapaymentsLog &= "== QSTRING ==" & vbCrLf
                For Each itm As String In context.Request.QueryString.Keys
                    klarnapaymentsLog &= itm & " = " & context.Request.QueryString(itm) & vbCrLf
                Next

                klarnapaymentsLog &= "== LOG ==" & vbCrLf
                klarnapaymentsLog &= Log

                If errtext.Length > 0 Then
                    klarnapaymentsLog &= "== ERROR ==" & vbCrLf
                    klarnapaymentsLog &= errtext & vbCrLf
                End If

                CurrentPosition = 1120

                CurrentPosition = 1130
                klarnapaymentsLog &= "####################################" & vbCrLf
                CurrentPosition = 1140

                Dim file As String = path & "klarnapayments_call_" & Now.ToString("yyyyMMdd") & ".txt"
                CurrentPosition = 1150
                Dim fs As New IO.FileStream(file, If(IO.File.Exists(file) = False, IO.FileMode.Create, IO.FileMode.Append), IO.FileAccess.Write)
                Dim ws As New StreamWriter(fs)
                ws.BaseStream.Seek(0, SeekOrigin.End)
                ws.WriteLine(klarnapaymentsLog)
                ws.Close()

            Catch exx As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Builds the Klarna order request from a temp order: country and currency, one line per cart
    ''' row, a freight line, a fee line for any remainder, both addresses, the confirmation URL and
    ''' the totals. It returns Nothing for any country outside the four handled below. It may change
    ''' tOrder.Currency and tOrder.Rate. Exceptions are rethrown with the last position reached.
    ''' </summary>
    Protected Friend Function GetKlarnaCreateOrderRequest(tOrder As DataTypes.Webshop.Order) As PaymentOrder
        Dim CurrentPosition As Integer = 0
        Try
            CurrentPosition = 10
            Dim data As New Global.Klarna.Rest.Core.Model.PaymentOrder()

            CurrentPosition = 20
            Dim path As String = HttpContext.Current.Server.MapPath(New Functions.Files().Folder_Webshop)
            CurrentPosition = 30

            ' Gross total in the shop's standard currency: each row's price plus VAT, plus freight
            ' and payment cost. For example rows worth 900 gross, freight 50 and payment cost 30
            ' give 980.
            Dim GrandTotal As Double = tOrder.TempOrderDetailList.Sum(Function(line As DataTypes.Webshop.ShoppingCart) line.RowPrice + line.RowVat) + tOrder.FreightCost + tOrder.PaymentCost

            Dim GrandTotalTax As Double = 0
            Dim ItemsTotalPrice As Double = 0

            CurrentPosition = 40

            Dim tTextStandard As New DataTypes.TextsStandard With {
                .LanguageId = tOrder.LanguageId
            }

            CurrentPosition = 50

            ' Country 43 maps to SE/SEK, 34 to NO/NOK, 15 to FI/EUR and 13 to DK/DKK; each case
            ' forces the order onto that currency and takes the locale from the instance language.
            Select Case tOrder.Country
                Case 43
                    CurrentPosition = 100
                    If tOrder.Currency <> "SEK" Then
                        CurrentPosition = 110
                        tOrder.Currency = "SEK"
                        ' The rate is recalculated only when the currency is switched; an order
                        ' already in SEK keeps its stored rate.
                        tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    End If


                    CurrentPosition = 150
                    data.PurchaseCountry = "SE"
                    data.PurchaseCurrency = "SEK"
                    data.Locale = Me.getLocale(typeLocale.PaymentMethodWidget)

                Case 34
                    CurrentPosition = 200
                    If tOrder.Currency <> "NOK" Then
                        CurrentPosition = 210
                        tOrder.Currency = "NOK"
                        tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1, SettingsWebshop.Currency_Standard, tOrder.Currency)

                    End If


                    CurrentPosition = 250
                    data.PurchaseCountry = "NO"
                    data.PurchaseCurrency = "NOK"
                    data.Locale = Me.getLocale(typeLocale.PaymentMethodWidget)

                Case 15
                    CurrentPosition = 300
                    If tOrder.Currency <> "EUR" Then
                        CurrentPosition = 310
                        tOrder.Currency = "EUR"
                        tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    End If

                    CurrentPosition = 350
                    data.PurchaseCountry = "FI"
                    data.PurchaseCurrency = "EUR"
                    data.Locale = Me.getLocale(typeLocale.PaymentMethodWidget)

                Case 13
                    CurrentPosition = 400
                    If tOrder.Currency <> "DKK" Then
                        CurrentPosition = 410
                        tOrder.Currency = "DKK"
                        tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    End If

                    CurrentPosition = 450
                    data.PurchaseCountry = "DK"
                    data.PurchaseCurrency = "DKK"
                    data.Locale = Me.getLocale(typeLocale.PaymentMethodWidget)
                Case Else
                    Return Nothing
            End Select

            CurrentPosition = 1000


            ' GrandTotal is converted only when the order's currency differs from the standard
            ' currency.
            If tOrder.Currency <> SettingsWebshop.Currency_Standard Then
                GrandTotal *= tOrder.Rate
            End If
            CurrentPosition = 1010

            CurrentPosition = 1200
            data.OrderLines = New List(Of OrderLine)

            ' CurrentPosition grows by one per row from 1200, so an error on the third row is
            ' reported as 1203.
            For Each item As DataTypes.Webshop.ShoppingCart In tOrder.TempOrderDetailList
                CurrentPosition += 1

                ' Gross unit price in the order currency: for RowPrice 160, RowVat 40, Amount 2
                ' and Rate 1 the unit price is 100 and the row total 200.
                Dim unitPrice As Double = (item.RowPrice / item.Amount + item.RowVat / item.Amount) * tOrder.Rate

                ' The product's VAT percentage is read as a whole number, for example 25.
                Dim VATProductPercent As Integer = New ProductHandler() With {
                    .ProductId = item.ProductId,
                    .LanguageId = tOrder.LanguageId
                }.VATproduct


                ItemsTotalPrice += unitPrice * item.Amount
                Dim rowTotalPrice As Double = (unitPrice) * item.Amount

                ' Row tax is the row's VAT converted by the rate, 40 in the example above, and it
                ' also feeds the order's total tax.
                Dim itemrowVAT As Double = item.RowVat * tOrder.Rate


                GrandTotalTax += itemrowVAT

                ' TaxRate is the percentage times 100, so 25 percent becomes 2500, matching the
                ' fixed rate on the freight and fee lines.
                data.OrderLines.Add(New OrderLine() With {
                    .Name = (New ProductHandler() With {
                        .ProductId = item.ProductId,
                        .LanguageId = tOrder.LanguageId
                        }).Name,
                    .Quantity = item.Amount,
                    .TaxRate = VATProductPercent * 100,
                    .UnitPrice = unitPrice.ToKlarnaZeroDecimalFormat,
                    .TotalAmount = rowTotalPrice.ToKlarnaZeroDecimalFormat,
                    .TotalTaxAmount = itemrowVAT.ToKlarnaZeroDecimalFormat
                    })
            Next
            CurrentPosition = 1500
            ' A freight line is added only for positive freight, always at 25 percent VAT included
            ' in the price.
            If tOrder.FreightCost > 0 Then
                CurrentPosition = 1510
                Dim freightPriceIncTax As Double = (tOrder.FreightCost) * tOrder.Rate
                ItemsTotalPrice += (freightPriceIncTax)
                ' Holds the net part of freight: with 25 percent VAT included, net is 80 percent
                ' of gross. For freight 50 at rate 1 the line's tax is 10.
                Dim freightVAT As Double = ((freightPriceIncTax) * 0.8)

                GrandTotalTax += ((tOrder.FreightCost * tOrder.Rate) - freightVAT)
                data.OrderLines.Add(New OrderLine() With {
                        .Name = tTextStandard.Text(Functions3DG.TextsStandardEnum.Standard.Standard, Functions3DG.TextsStandardEnum.Webshop.FreightPrice),
                        .Quantity = 1,
                        .TaxRate = 2500,
                        .UnitPrice = (tOrder.FreightCost * tOrder.Rate).ToKlarnaZeroDecimalFormat,
                        .TotalAmount = (tOrder.FreightCost * tOrder.Rate).ToKlarnaZeroDecimalFormat,
                        .TotalTaxAmount = ((tOrder.FreightCost * tOrder.Rate) - freightVAT).ToKlarnaZeroDecimalFormat
                    })
            End If

            CurrentPosition = 1550

            ' Any part of GrandTotal not covered by item and freight lines becomes one fee line,
            ' so the lines add up to the order amount. With 980 total and 950 already in lines,
            ' the fee is 30 with tax 6; nothing is added when lines already reach or exceed the
            ' total.
            If GrandTotal > ItemsTotalPrice Then
                CurrentPosition = 1560
                Dim feePriceIncTax As Double = (GrandTotal - ItemsTotalPrice)

                ItemsTotalPrice += feePriceIncTax
                Dim feeVAT As Double = ((feePriceIncTax) * 0.8)

                GrandTotalTax += (feePriceIncTax - feeVAT)

                data.OrderLines.Add(New OrderLine() With {
                                .Name = tTextStandard.Text(Functions3DG.TextsStandardEnum.Standard.Standard, Functions3DG.TextsStandardEnum.Webshop.Fees),
                                .Quantity = 1,
                                .TaxRate = 2500,
                                .UnitPrice = (feePriceIncTax).ToKlarnaZeroDecimalFormat,
                                .TotalAmount = (feePriceIncTax).ToKlarnaZeroDecimalFormat,
                                .TotalTaxAmount = (feePriceIncTax - feeVAT).ToKlarnaZeroDecimalFormat
                            })
            End If

            CurrentPosition = 1600

            CurrentPosition = 1610
            ' Shipping and billing addresses are built from the same order fields, preferring the
            ' mobile number when one is set.
            data.ShippingAddress = New PaymentAddressInfo With {
                    .Email = tOrder.Mail,
                    .Phone = If(String.IsNullOrWhiteSpace(tOrder.MobileNo), tOrder.PhoneNo, tOrder.MobileNo),
                    .GivenName = tOrder.FirstName,
                    .FamilyName = tOrder.LastName,
                    .StreetAddress = tOrder.PostAdress1,
                    .StreetAddress2 = tOrder.PostAdress2,
                    .PostalCode = tOrder.PostZip,
                    .City = tOrder.PostCity,
                    .Country = data.PurchaseCountry,
                    .OrganizationName = tOrder.Comment
                    }


            CurrentPosition = 1620

            data.BillingAddress = New PaymentAddressInfo With {
                    .Email = tOrder.Mail,
                    .Phone = If(String.IsNullOrWhiteSpace(tOrder.MobileNo), tOrder.PhoneNo, tOrder.MobileNo),
                    .GivenName = tOrder.FirstName,
                    .FamilyName = tOrder.LastName,
                    .StreetAddress = tOrder.PostAdress1,
                    .StreetAddress2 = tOrder.PostAdress2,
                    .PostalCode = tOrder.PostZip,
                    .City = tOrder.PostCity,
                    .Country = data.PurchaseCountry,
                    .OrganizationName = tOrder.Comment
                    }


            CurrentPosition = 1650
            ' The confirmation URL points at the checkout page with step=finished and the order
            ' guid, using the instance's language and mobile flag.
            data.MerchantUrls = New PaymentMerchantUrls With {
                .Confirmation = Functions3DG.URL.GetFullHost(True, True) & New Handlers.Webshop.ShoppingCartHandler With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}.URL_Checkout.Replace("~", "") & "?step=finished&og=" & tOrder.OrderGuid
            }

            data.MerchantReference1 = tOrder.OrderNo


            ' Order amount is the converted GrandTotal and order tax the sum of row, freight and
            ' fee taxes, passed through the same formatting as the line amounts.
            data.OrderAmount = (GrandTotal).ToKlarnaZeroDecimalFormat
            data.OrderTaxAmount = GrandTotalTax.ToKlarnaZeroDecimalFormat


            Return data

        Catch ex As Exception
            Throw New Exception("Unable to create Klarna payments create order request [" & CurrentPosition & "] " & ex.Message, ex)
        End Try
    End Function

#End Region
End Class
End Namespace
