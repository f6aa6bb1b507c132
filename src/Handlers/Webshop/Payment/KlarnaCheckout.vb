Imports System.Web
Imports QuasaDex.Handlers.Webshop.Payment.KcoAPI.Client
Imports System.IO
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment
''' <summary>
''' Handles two kinds of Klarna Checkout server calls, each reading the Klarna order id from the
''' query string and appending a trace of the request to a daily text file in a paymentlog folder.
''' ServerCall fetches the order from Klarna and, once it is authorized, turns the matching local
''' order into a paid order. scShippingOptionUpdate answers a shipping change with recalculated
''' order lines and stores the chosen delivery on the temporary order.
''' </summary>
Public Class KlarnaCheckout

    Public Structure Message
        Public Property Text As String
    End Structure

    ''' <summary>
    ''' Selects which locale table getLocale applies; PaymentMethodWidget is its only member.
    ''' </summary>
    Private Enum typeLocale As Integer
        PaymentMethodWidget = 0
    End Enum

    ''' <summary>
    ''' Chooses the locale returned by getLocale and the language of the confirmation report sent
    ''' from ServerCall; the default 0 matches no case and falls through to sv_se.
    ''' </summary>
    Public Property LanguageId As Integer = 0

    ''' <summary>
    ''' Backing field for tKlarnaCheckout, created on first access.
    ''' </summary>
    Private _tKlarnaCheckout As DataTypes.Webshop.PaymenttypesCustomer.Settings.KlarnaCheckout = Nothing

    ''' <summary>
    ''' Settings object shared by IsInUse and ServerCall, which read Eid, SharedSecret and
    ''' UseBetaTestServer from it; the same instance is returned on every later access.
    ''' </summary>
    Protected Friend ReadOnly Property tKlarnaCheckout As DataTypes.Webshop.PaymenttypesCustomer.Settings.KlarnaCheckout
        Get
            If _tKlarnaCheckout Is Nothing Then _tKlarnaCheckout = New DataTypes.Webshop.PaymenttypesCustomer.Settings.KlarnaCheckout
            Return _tKlarnaCheckout
        End Get
    End Property

    ''' <summary>
    ''' Reports the integration as in use only when the Eid setting has at least one character.
    ''' </summary>
    Public ReadOnly Property IsInUse As Boolean
        Get
            If Me.tKlarnaCheckout.Eid.Length > 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Always returns an empty string, so a page that embeds it adds no markup.
    ''' </summary>
    Public Shared ReadOnly Property ScriptTag As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Maps LanguageId to a Klarna locale: 2 gives nb_no, 4 gives fi_fi and 7 gives de_de, while 1,
    ''' 3, 6 and any other id give sv_se. For example, LanguageId 5 reaches Case Else and returns
    ''' sv_se. The final return is reached only for a type other than PaymentMethodWidget.
    ''' </summary>
    Private Function getLocale(type As typeLocale) As String
        Select Case type
            Case typeLocale.PaymentMethodWidget
                Select Case Me.LanguageId
                    Case 1
                        Return "sv_se"
                    Case 2
                        Return "nb_no"
                    Case 3
                        Return "sv_se" 'Not supported by Klarna, but used on Onlinebanking
                    Case 4
                        Return "fi_fi"
                    Case 6
                        Return "sv_se" 'Not supported by Klarna, but used on Onlinebanking
                    Case 7
                        Return "de_de"
                    Case Else
                        Return "sv_se"
                End Select
        End Select
        Return "sv_se"
    End Function

    ''' <summary>
    ''' Default property indexed by price; its body yields an empty string, and an exception would
    ''' be returned as its message inside a div with class obs instead of being thrown.
    ''' </summary>
    Default Protected Friend ReadOnly Property PaymentMethodWidget(price As Double) As String
        Get
            Try
                'https://developers.klarna.com/documentation/klarna-payments/other-integration-areas/adding-klarna-js-script/
                'Loading a client token JavaScript file on a full page reload (ie href="url") creates a new session and a new client token, for the stored customer data. 
                'If customer details are updated on the client, call Klarna JS methods and pass the updated data as a parameter instead

                'Klarna updating the widget is currently not needed since there is no customer data. 
                'Upon inspection in the change events for the option boxes on the product.aspx
                'page (ctlReady.ascx), no value change events work. In fact, the entire section
                'containing country, name and especially postnumber possesses no change events at all.

                Return ""
            Catch ex As Exception
                Return "<div class=""obs"">" & ex.Message & "</div>"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Called for Klarna's push of a completed checkout. It fetches the order by its Klarna id and
    ''' acts only on an AUTHORIZED status. It then either finalises a temporary order, copying in
    ''' the billing address and sending a confirmation, or refreshes the payment status of an order
    ''' that already exists. After that it acknowledges the order to Klarna, and it always writes a
    ''' trace of the call in Finally.
    ''' </summary>
    Protected Friend Sub ServerCall(ByRef context As HttpContext)

        ' iSeq holds the number of the last stage reached and is put into the error text, so a
        ' failure can be traced to a step. sLog collects the trace that Finally writes to the
        ' file, and sError holds the error text for that file.
        Dim iSeq As Integer = 0
        Dim sLog As String = ""
        Dim sError As String = ""

        Try

            '--- Get the OrderID passed by the request by KCO
            iSeq = 10
            ' Accepts the id under either klarna_order_id or klarna-order-id, preferring the
            ' underscore form, and uses an empty string when neither key is present.
            Dim sKlarnaOrderId As String = If(HttpContext.Current.Request.QueryString("klarna_order_id") IsNot Nothing OrElse HttpContext.Current.Request.QueryString("klarna-order-id") IsNot Nothing, If(HttpContext.Current.Request.QueryString("klarna_order_id") IsNot Nothing, HttpContext.Current.Request.QueryString("klarna_order_id"), HttpContext.Current.Request.QueryString("klarna-order-id")), "")
            sLog &= String.Format("Klarna orderid: {0}" & vbCrLf, sKlarnaOrderId)

            '--- Get payment method info from KCO
            iSeq = 100
            ' The connector authenticates with Eid and SharedSecret and targets the test base URL
            ' when UseBetaTestServer is set, otherwise the production one.
            Dim oConnector As KcoAPI.Transport.IConnector = KcoAPI.Transport.ConnectorFactory.Create(tKlarnaCheckout.Eid, tKlarnaCheckout.SharedSecret, If(tKlarnaCheckout.UseBetaTestServer, EuTestBaseUrl, EuBaseUrl))
            iSeq = 110
            Dim oCheckoutClient As New KcoAPI.Client(oConnector)
            iSeq = 120
            Dim oOrder As KcoAPI.OrderManagement.IOrder = oCheckoutClient.NewOrder(sKlarnaOrderId)
            iSeq = 130
            ' Fetch retrieves the order's current state from Klarna; its Status decides whether
            ' anything is processed, and Fraudstatus selects the local transaction status below.
            Dim oOrderFetched As KcoAPI.Models.OrderData = oOrder.Fetch()
            sLog &= String.Format("Klarna order fetched. Status: {0} Fraudstatus: {1}" & vbCrLf, oOrderFetched.Status, oOrderFetched.Fraudstatus)

            '--- Process the order
            If oOrderFetched.Status.ToUpper = "AUTHORIZED" Then
                ' Runs only when Status equals AUTHORIZED without regard to case; any other status
                ' is only logged, changes no local data and is not acknowledged.
                iSeq = 200
                Dim oOrderLocal As New DataTypes.Webshop.Order
                Dim bNewOrder As Boolean = True
                ' A temporary order matches either by TransactCardtype equal to the Klarna id or
                ' by OrderNo equal to MerchantReference1. CLng on that reference throws for a
                ' non-numeric value, which ends in the Catch block. A matched temporary order
                ' receives the billing name, address, mail and phone from Klarna.
                If oOrderLocal.TempOrderList.Exists(Function(n As DataTypes.Webshop.Order) n.TransactCardtype = sKlarnaOrderId OrElse n.OrderNo = CLng(oOrderFetched.MerchantReference1)) Then
                    oOrderLocal = oOrderLocal.TempOrderList.Find(Function(n As DataTypes.Webshop.Order) n.TransactCardtype = sKlarnaOrderId OrElse n.OrderNo = CLng(oOrderFetched.MerchantReference1))
                    sLog &= String.Format("Temporary order: {0} - {1}" & vbCrLf, oOrderLocal.OrderNo, oOrderLocal.OrderGuid)
                    oOrderLocal.FirstName = oOrderFetched.BillingAddress.GivenName
                    oOrderLocal.LastName = oOrderFetched.BillingAddress.FamilyName
                    oOrderLocal.PostAdress1 = oOrderFetched.BillingAddress.StreetAddress
                    oOrderLocal.PostAdress2 = oOrderFetched.BillingAddress.StreetAddress2
                    oOrderLocal.PostZip = oOrderFetched.BillingAddress.PostalCode
                    oOrderLocal.PostCity = oOrderFetched.BillingAddress.City
                    oOrderLocal.StateProvince = oOrderFetched.BillingAddress.Region
                    ' The country defaults to id 43. Any other Klarna country code is looked up by
                    ' CountryCode without regard to case, and a code with no match keeps 43 and is
                    ' noted in the log.
                    oOrderLocal.Country = 43 'Sweden
                    If oOrderFetched.BillingAddress.Country.ToUpper <> "SE" Then
                        sLog &= String.Format("Country not SE: {0}" & vbCrLf, oOrderFetched.BillingAddress.Country.ToUpper)
                        Dim oCountries As New DataTypes.Country
                        If oCountries.Countries.Exists(Function(n As DataTypes.Country) n.CountryCode.ToUpper = oOrderFetched.BillingAddress.Country.ToUpper) Then
                            oOrderLocal.Country = oCountries.Countries.Find(Function(n As DataTypes.Country) n.CountryCode.ToUpper = oOrderFetched.BillingAddress.Country.ToUpper).CountryId
                            sLog &= String.Format("Country {0} found as ID: {1} " & vbCrLf, oOrderFetched.BillingAddress.Country.ToUpper, oOrderLocal.Country)
                        Else
                            sLog &= String.Format("Country {0} not found!" & vbCrLf, oOrderFetched.BillingAddress.Country.ToUpper)
                        End If
                        oCountries = Nothing
                    End If
                    oOrderLocal.Mail = oOrderFetched.BillingAddress.Email
                    oOrderLocal.PhoneNo = oOrderFetched.BillingAddress.Phone
                ElseIf oOrderLocal.OrderList.Exists(Function(n As DataTypes.Webshop.Order) n.TransactCardtype = sKlarnaOrderId) Then
                    ' When only a finished order matches, bNewOrder stays False, so a repeat
                    ' callback for it just saves the payment status and creates no second order or
                    ' confirmation.
                    bNewOrder = False
                    oOrderLocal = oOrderLocal.OrderList.Find(Function(n As DataTypes.Webshop.Order) n.TransactCardtype = sKlarnaOrderId)
                    sLog &= String.Format("Existing order: {0}" & vbCrLf, oOrderLocal.OrderNo)
                Else
                    Throw New Exception("No order found for KCO ID: " & sKlarnaOrderId)
                End If
                ' Both branches mark the order as paid with Transact 0. Fraudstatus is compared
                ' case-sensitively, so a value such as "accepted" in lower case maps to NA.
                oOrderLocal.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
                oOrderLocal.Transact = 0
                Select Case oOrderFetched.Fraudstatus
                    Case "ACCEPTED"
                        oOrderLocal.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.KcoAUTHORIZED_ACCEPTED
                    Case "PENDING"
                        oOrderLocal.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.KcoAUTHORIZED_PENDING
                    Case "REJECTED"
                        oOrderLocal.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.KcoAUTHORIZED_REJECTED
                    Case Else
                        oOrderLocal.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.NA
                End Select

                If bNewOrder Then
                    iSeq = 500
                    ' TempSave stores the copied billing data before CreateOrder turns the
                    ' temporary order into a real one. The order that CreateOrder returns supplies
                    ' the OrderId the confirmation report needs.
                    oOrderLocal.TempSave()
                    iSeq = 510
                    oOrderLocal = oOrderLocal.CreateOrder()
                    sLog &= String.Format("Order created" & vbCrLf)

                    iSeq = 550
                    ' Builds the confirmation in the shop's LanguageId and also sends it to the
                    ' shop (SendToShop).
                    Dim oReport As New Reports.Webshop.Order With {.OrderId = oOrderLocal.OrderId, .LanguageId = Me._LanguageId, .ReportType = Reports.Webshop.Order.tReportType.ConfirmationSend, .SendToShop = True}
                    oReport.CreateReport(False)
                    sLog &= String.Format("Confirmation sent" & vbCrLf)
                Else
                    iSeq = 600
                    oOrderLocal.SaveOrderPaymentstatus()
                End If

                iSeq = 610
                oOrderLocal = Nothing

                ' Acknowledge is reached only after every local save and the confirmation have
                ' succeeded; any earlier exception leaves the order unacknowledged at Klarna.
                oOrder.Acknowledge()
            End If

        Catch ex As Exception
            ' sError is set before rethrowing so that the Finally block can add it to the log
            ' file; the new exception carries the iSeq stage and keeps the original as its inner
            ' exception.
            sError = String.Format("Unable process servercall (Handlers.Webshop.Payment.KlarnaCheckout.ServerCall) [{0}] {1}", iSeq, ex.Message)
            Throw New Exception(String.Format("Unable process servercall (Handlers.Webshop.Payment.KlarnaCheckout.ServerCall) [{0}] {1}", iSeq, ex.Message), ex)
        Finally
            ' The empty Catch keeps a logging failure from replacing the original exception or
            ' failing a successful call.
            Try
                '--- Put the server call to file always
                iSeq = 1000
                Dim sBaseFolder As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                If Not Directory.Exists(sBaseFolder) Then Directory.CreateDirectory(sBaseFolder)

                iSeq = 1100
                Dim sContent As String = Date.Now & vbCrLf

                iSeq = 1110
                ' The input stream is rewound so the whole body is read for the log even if it was
                ' consumed earlier.
                context.Request.InputStream.Position = 0
                sContent &= "== CONTENT ==" & vbCrLf
                ' Each & becomes a line break, so every pair of a form-encoded body appears on its
                ' own line.
                sContent &= (New StreamReader(context.Request.InputStream)).ReadToEnd.Replace("&", vbCrLf) & vbCrLf

                sContent &= "== FORM ==" & vbCrLf
                For Each s As String In context.Request.Form.Keys
                    sContent &= s & " = " & context.Request.Form(s) & vbCrLf
                Next

                sContent &= "== QSTRING ==" & vbCrLf
                For Each s As String In context.Request.QueryString.Keys
                    sContent &= s & " = " & context.Request.QueryString(s) & vbCrLf
                Next

                sContent &= "== LOG ==" & vbCrLf
                sContent &= sLog

                If sError.Length > 0 Then
                    sContent &= "== ERROR ==" & vbCrLf
                    sContent &= sError & vbCrLf
                End If

                iSeq = 1120

                iSeq = 1130
                sContent &= ("####################################" & vbCrLf)

                iSeq = 1140
                ' The file name includes the local date as yyyyMMdd, so each day gets its own file
                ' and later calls on that day are appended to it.
                Dim sFilePath As String = sBaseFolder & "klarnaco_call_" & Date.Now.ToString("yyyyMMdd") & ".txt"

                iSeq = 1150
                ' Creates the file if it is absent and otherwise appends; the Seek to the end
                ' keeps the write after existing content, and Close flushes the writer and closes
                ' the file.
                Dim l_oFile = New FileStream(sFilePath, If(Not File.Exists(sFilePath), FileMode.Create, FileMode.Append), FileAccess.Write)
                Dim l_oStream = New StreamWriter(l_oFile)
                l_oStream.BaseStream.Seek(0, SeekOrigin.End)
                l_oStream.WriteLine(sContent)
                l_oStream.Close()
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Called when the customer picks a shipping option in Klarna Checkout. It rebuilds the order
    ''' lines with exactly one shipping_fee line for the chosen option, recomputes the totals and
    ''' returns them as JSON. It also records the delivery and freight cost on the matching
    ''' temporary order.
    ''' </summary>
    Protected Friend Sub scShippingOptionUpdate(ByRef context As HttpContext)

        Dim iSeq As Integer = 0
        Dim sLog As String = ""
        Dim sError As String = ""
        Dim bLog As Boolean = True

        Try

            iSeq = 10
            ' Same id lookup as in ServerCall; an empty id matches no order below.
            Dim sKlarnaOrderId As String = If(HttpContext.Current.Request.QueryString("klarna_order_id") IsNot Nothing OrElse HttpContext.Current.Request.QueryString("klarna-order-id") IsNot Nothing, If(HttpContext.Current.Request.QueryString("klarna_order_id") IsNot Nothing, HttpContext.Current.Request.QueryString("klarna_order_id"), HttpContext.Current.Request.QueryString("klarna-order-id")), "")
            sLog &= String.Format("Klarna orderid: {0}" & vbCrLf, sKlarnaOrderId)

            '--- Convert the JSON to something we can work with
            iSeq = 100
            ' Reading the body here consumes the input stream, which is why the logging in Finally
            ' rewinds it.
            Dim oCallback As KcoAPI.Models.Callbacks.ShippingOptionUpdate = JsonConvert.DeserializeObject(Of KcoAPI.Models.Callbacks.ShippingOptionUpdate)((New StreamReader(context.Request.InputStream)).ReadToEnd)

            iSeq = 110
            sLog &= String.Format("OrderAmount: {0}" & vbCrLf, oCallback.OrderAmount)
            sLog &= String.Format("SelectedShippingOptions: {0}" & vbCrLf, oCallback.SelectedShippingOptions.ConvertToJson)

            iSeq = 120
            ' Replace shipping fee item

            Dim oReply As New KcoAPI.Models.Callbacks.ShippingOptionUpdateReply With {.PurchaseCurrency = oCallback.PurchaseCurrency, .OrderLines = New List(Of KcoAPI.Models.OrderLine)}
            ' The reply keeps the purchase currency of the callback and starts with an empty list
            ' that the loop fills.
            iSeq = 150
            Dim plOrderAmount As Long = 0
            Dim plOrderTaxAmount As Long = 0
            ' Copies every line except shipping_fee lines and sums their amounts, so the old
            ' shipping charge leaves both the lines and the totals. For example, item lines of
            ' 10000 and 5000 with an old fee of 4900, followed by a new option priced 2900, give
            ' an OrderAmount of 17900.
            For Each oOrderLine As KcoAPI.Models.OrderLine In oCallback.OrderLines
                iSeq = 160
                If oOrderLine.Type <> "shipping_fee" Then
                    iSeq = 170
                    plOrderAmount += oOrderLine.TotalAmount
                    plOrderTaxAmount += oOrderLine.TotalTaxAmount
                    oReply.OrderLines.Add(oOrderLine)
                End If
            Next

            '--- Add shipping
            iSeq = 200
            ' Adds the selected option's price and tax to the totals that will be sent back.
            plOrderAmount += oCallback.SelectedShippingOptions.Price
            plOrderTaxAmount += oCallback.SelectedShippingOptions.TaxAmount
            iSeq = 210
            ' The new shipping line has quantity 1, so its unit price and total both equal the
            ' option price, and its reference is freight_ followed by the ShippingId.
            oReply.OrderLines.Add(New KcoAPI.Models.OrderLine() With {.Type = "shipping_fee", .Reference = "freight_" & oCallback.SelectedShippingOptions.ShippingId,
                             .Name = oCallback.SelectedShippingOptions.Name, .Quantity = 1, .UnitPrice = oCallback.SelectedShippingOptions.Price,
                             .TaxRate = oCallback.SelectedShippingOptions.TaxRate, .TotalAmount = oCallback.SelectedShippingOptions.Price,
                             .TotalTaxAmount = oCallback.SelectedShippingOptions.TaxAmount})

            iSeq = 300
            ' The totals are set only after all lines are in place, so they match the sum of the
            ' reply's lines.
            oReply.OrderAmount = plOrderAmount
            oReply.OrderTaxAmount = plOrderTaxAmount

            iSeq = 310
            sLog &= String.Format("Reply:{0}{1}{0}", vbCrLf, oReply.ConvertToJson)

            '--- Change the order in the webshop
            iSeq = 500
            Dim oOrderLocal As New DataTypes.Webshop.Order
            ' Only temporary orders are searched, by TransactCardtype alone. FreightCost is the
            ' price divided by 100, so a price of 2900 is stored as 29. With no match the reply is
            ' still sent and "No order found!" is logged.
            If oOrderLocal.TempOrderList.Exists(Function(n As DataTypes.Webshop.Order) n.TransactCardtype = sKlarnaOrderId) Then
                iSeq = 510
                oOrderLocal = oOrderLocal.TempOrderList.Find(Function(n As DataTypes.Webshop.Order) n.TransactCardtype = sKlarnaOrderId)
                iSeq = 520
                sLog &= String.Format("Ordernumber: {1}{0}", vbCrLf, oOrderLocal.OrderNo)
                oOrderLocal.Delivery = oCallback.SelectedShippingOptions.ShippingId
                oOrderLocal.FreightCost = oCallback.SelectedShippingOptions.Price / 100
                oOrderLocal.TempSave()
            Else
                iSeq = 550
                bLog = True
                sLog &= String.Format("No order found!{0}", vbCrLf)
            End If


            iSeq = 1000
            ' Replaces any buffered output with the serialized reply as UTF-8 JSON and sends
            ' headers so that it is not cached.
            context.Response.Clear()
            context.Response.AddHeader("Cache-Control", "no-cache")
            context.Response.Expires = 0
            context.Response.Cache.SetNoStore()
            context.Response.AddHeader("Pragma", "no-cache")
            context.Response.ContentType = "application/json"
            context.Response.ContentEncoding = System.Text.Encoding.UTF8
            context.Response.Write(JsonConvert.SerializeObject(oReply))

        Catch ex As Exception
            ' Same as in ServerCall: sError goes into the log file and the exception is rethrown
            ' with the stage number.
            sError = String.Format("Unable process servercall (Handlers.Webshop.Payment.KlarnaCheckout.scShippingOptionUpdate) [{0}] {1}", iSeq, ex.Message)
            Throw New Exception(String.Format("Unable process servercall (Handlers.Webshop.Payment.KlarnaCheckout.scShippingOptionUpdate) [{0}] {1}", iSeq, ex.Message), ex)
        Finally
            Try
                '--- Put the server call to file always
                iSeq = 1000
                ' Writes the same sections as ServerCall, but to a separate daily
                ' klarnaco_sou_call_ file, when bLog is set or an error was recorded.
                If bLog OrElse sError.Length > 0 Then
                    Dim sBaseFolder As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                    If Not Directory.Exists(sBaseFolder) Then Directory.CreateDirectory(sBaseFolder)

                    iSeq = 1100
                    Dim sContent As String = Date.Now & vbCrLf

                    iSeq = 1110
                    context.Request.InputStream.Position = 0
                    sContent &= "== CONTENT ==" & vbCrLf
                    sContent &= (New StreamReader(context.Request.InputStream)).ReadToEnd.Replace("&", vbCrLf) & vbCrLf

                    sContent &= "== FORM ==" & vbCrLf
                    For Each s As String In context.Request.Form.Keys
                        sContent &= s & " = " & context.Request.Form(s) & vbCrLf
                    Next

                    sContent &= "== QSTRING ==" & vbCrLf
                    For Each s As String In context.Request.QueryString.Keys
                        sContent &= s & " = " & context.Request.QueryString(s) & vbCrLf
                    Next

                    sContent &= "== LOG ==" & vbCrLf
                    sContent &= sLog

                    If sError.Length > 0 Then
                        sContent &= "== ERROR ==" & vbCrLf
                        sContent &= sError & vbCrLf
                    End If

                    iSeq = 1120
                    sContent &= ("####################################" & vbCrLf)

                    iSeq = 1140
                    Dim sFilePath As String = sBaseFolder & "klarnaco_sou_call_" & Date.Now.ToString("yyyyMMdd") & ".txt"

                    iSeq = 1150
                    Dim l_oFile = New FileStream(sFilePath, If(Not File.Exists(sFilePath), FileMode.Create, FileMode.Append), FileAccess.Write)
                    Dim l_oStream = New StreamWriter(l_oFile)
                    l_oStream.BaseStream.Seek(0, SeekOrigin.End)
                    l_oStream.WriteLine(sContent)
                    l_oStream.Close()
                End If
            Catch
            End Try
        End Try

    End Sub

End Class
End Namespace
