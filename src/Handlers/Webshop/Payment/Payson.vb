' Starts a Payson payment for the visitor's temporary order and processes Payson's payment
' notification for it. ShopWindow finds the temporary order through the shopping cart guid and
' settles on SEK or EUR as the currency. It builds the sender, receiver and PayData, requests a
' payment token, stores the token on the order and redirects the browser to Payson. ServerCall
' reads the posted notification, has Payson validate it, and on a completed or transferred payment
' marks the order matching the tracking id as paid. The tracking id that ShopWindow sets is the
' cart guid, which ServerCall matches against OrderGuid.
Imports System.Web
Imports System.IO

Imports PaysonIntegration
Imports PaysonIntegration.Data
Imports PaysonIntegration.Response
Imports PaysonIntegration.Utils

Namespace Handlers.Webshop.Payment
    Public Class Payson
        ''' <summary>
        ''' Set from the order in ShopWindow; ServerCall reads it for the confirmation report but
        ''' never assigns it, so there it holds whatever the caller set through LanguageId.
        ''' </summary>
        Private _LanguageId As Integer
        Private _IsMobile As Boolean = False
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

        ''' <summary>
        ''' iStep records how far the method got, and the wrapping exception at the end reports it.
        ''' If the cart has no temporary order, the method returns without writing any response.
        ''' </summary>
        Protected Friend Sub ShopWindow(ByRef context As HttpContext)
            Dim iStep As Integer = 0
            Try
                iStep = 10
                Dim oOrder As New QuasaDex.DataTypes.Webshop.Order
                Dim sCartGuid As String = (New QuasaDex.Handlers.Webshop.ShoppingCartHandler).CartGuid(False)

                'Control so order is saved for user
                If Not oOrder.TempOrderList.Exists(Function(n) n.OrderGuid = sCartGuid) Then Exit Sub

                iStep = 20
                oOrder = oOrder.TempOrderList.Find(Function(n) n.OrderGuid = sCartGuid)

                iStep = 30
                Me._LanguageId = oOrder.LanguageId
                ' CType on the query string value accepts "True"/"False" or a numeric string
                ' (non-zero gives True); any other text throws, and the exception is reported with
                ' step 30.
                If Not context.Request.QueryString("ismobile") Is Nothing Then _IsMobile = CType(context.Request.QueryString("ismobile"), Boolean)

                iStep = 40
                Dim oSettings As New QuasaDex.DataTypes.Webshop.Settings(True)
                Dim oPayson As New QuasaDex.DataTypes.Webshop.PaymenttypesCustomer.Settings.Payson
                Dim oText As New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}

                iStep = 50
                ' Gross amount in the order's currency. Example: PriceTotal 800 and VatTotal 200
                ' give 1000.
                Dim dTotalPrice As Double = oOrder.PriceTotal + oOrder.VatTotal
                Dim sCurrency As String = oOrder.Currency
                Dim sCheckoutUrl As String = New QuasaDex.Handlers.Webshop.ShoppingCartHandler With {.LanguageId = Me._LanguageId, .IsMobile = _IsMobile}.URL_Checkout
                ' A SEK or EUR order in a non-standard currency is multiplied by the order's Rate,
                ' e.g. 1000 × Rate. Any other foreign currency falls back to the shop's standard
                ' currency, and the amount is left unconverted.
                If sCurrency <> oSettings.Currency_Standard Then
                    iStep = 60
                    If sCurrency = "SEK" Or sCurrency = "EUR" Then
                        dTotalPrice = dTotalPrice * oOrder.Rate
                    Else
                        sCurrency = oSettings.Currency_Standard
                    End If
                End If

                iStep = 70
                ' After the previous block, only a standard currency other than SEK or EUR reaches
                ' this point. The gross total is then recomputed from the standard currency into
                ' SEK, so only SEK or EUR is sent.
                If sCurrency <> "SEK" And sCurrency <> "EUR" Then
                    iStep = 80
                    dTotalPrice = (New QuasaDex.DataTypes.Webshop.CurrencyRate).ExchangeCalculation(oOrder.PriceTotal + oOrder.VatTotal, oSettings.Currency_Standard, "SEK")
                    sCurrency = "SEK"
                End If

                iStep = 100
                Dim sender As New PaysonIntegration.Utils.Sender(oOrder.Mail) With {
                    .FirstName = oOrder.FirstName,
                    .LastName = oOrder.LastName
                }
                iStep = 110
                ' The single receiver is the shop's Payson account from settings. It is marked
                ' primary and receives the whole computed total.
                Dim receiver As New PaysonIntegration.Utils.Receiver(oPayson.ReceiverEmail, dTotalPrice) With {
                    .FirstName = oPayson.ReceiverFirstName,
                    .LastName = oPayson.ReceiverLastName
                }
                receiver.SetPrimaryReceiver(True)

                Dim receiversList As New List(Of Receiver)
                receiversList.Add(receiver)

                iStep = 120

                ' The first URL is the checkout page with step=finished and the order guid. The
                ' second is the plain checkout page. The text is the shop name, followed by the
                ' homepage in parentheses only when one is configured.
                Dim payData As New PayData(Functions3DG.URL.GetFullHost(True, True) & sCheckoutUrl & "?step=finished&og=" & oOrder.OrderGuid,
                                           Functions3DG.URL.GetFullHost(True, True) & sCheckoutUrl,
                                           oSettings.ShopName & If(oSettings.ShopHomepage.Length > 0, " (" & oSettings.ShopHomepage & ")", ""), sender, receiversList)

                iStep = 130
                ' Payson posts the payment notification to this address; ServerCall reads and
                ' validates such a post.
                payData.SetIpnNotificationUrl(Functions3DG.URL.GetFullHost(True, True) & "/paysonshop.system.htm")

                payData.GuaranteeOffered = GuaranteeOffered.Optional

                payData.SetCurrencyCode(sCurrency)

                iStep = 140
                ' Language 1 maps to Swedish, 4 to Finnish, and every other id to English.
                Select Case Me._LanguageId
                    Case 1
                        payData.SetLocaleCode("SV")
                    Case 4
                        payData.SetLocaleCode("FI")
                    Case Else
                        payData.SetLocaleCode("EN")
                End Select

                iStep = 150
                ' Limits the payment methods offered to card and bank.
                Dim fundingConstraints As New List(Of FundingConstraint)
                fundingConstraints.Add(FundingConstraint.CREDITCARD)
                fundingConstraints.Add(FundingConstraint.BANK)
                payData.SetFundingConstraints(fundingConstraints)

                ' The cart guid equals the temporary order's OrderGuid, because the order was
                ' found by that equality; ServerCall uses this value to find the order again.
                payData.SetTrackingId(sCartGuid)

                iStep = 200
                'Add products only if same currency as paysons system currency
                If oSettings.Currency_Standard = sCurrency Then
                    Dim oOrderProducts As New List(Of OrderItem)
                    For Each oOrderDetail As QuasaDex.DataTypes.Webshop.ShoppingCart In oOrder.TempOrderDetailList
                        Dim oProduct As New QuasaDex.Handlers.Webshop.ProductHandler With {.ProductId = oOrderDetail.ProductId, .LanguageId = Me._LanguageId}
                        Dim oOrderItem As New OrderItem(oProduct.Name)
                        ' Unit price is RowPrice / Amount. The tax rate is the VAT share of the
                        ' row, e.g. RowPrice 100 and RowVat 25 give (125/100) - 1 = 0.25. A zero
                        ' RowPrice gives rate 0 so the division is skipped.
                        oOrderItem.SetOptionalParameters(oProduct.ArtNoAlways, oOrderDetail.Amount, oOrderDetail.RowPrice / oOrderDetail.Amount, If(oOrderDetail.RowPrice <> 0, ((oOrderDetail.RowPrice + oOrderDetail.RowVat) / oOrderDetail.RowPrice) - 1, 0))
                        oOrderProducts.Add(oOrderItem)

                        oOrderItem = Nothing
                        oProduct = Nothing
                    Next

                    ' The default rate is 25 percent. When function 26 is allowed and the order's
                    ' country has an entry in the per-country list, that entry's VAT replaces it.
                    Dim iVat As Integer = 25
                    If oSettings.IsFunctionAllowed(26) Then
                        Dim oVat As New QuasaDex.DataTypes.Webshop.VatPerCountry
                        If oVat.VatList.Exists(Function(n) n.Country = oOrder.Country) Then
                            iVat = oVat.VatList.Find(Function(n) n.Country = oOrder.Country).VAT
                        End If
                        oVat = Nothing
                    End If
                    If oOrder.FreightCost > 0 Then
                        Dim oOrderItemFreight As New OrderItem(oText.Text(0, 147))
                        ' The freight cost is treated as gross and split into net price and rate.
                        ' Example: FreightCost 125 with iVat 25 gives 125 / 1.25 = 100 net and
                        ' rate 0.25; VB's / operator keeps 25/100 as 0.25.
                        oOrderItemFreight.SetOptionalParameters("freight_1", 1, oOrder.FreightCost / (1 + (iVat / 100)), iVat / 100)
                        oOrderProducts.Add(oOrderItemFreight)

                        oOrderItemFreight = Nothing
                    End If
                    If oOrder.PaymentCost > 0 Then
                        Dim oOrderItemFreight As New OrderItem(oOrder.PaymentName)
                        ' The payment fee gets the same gross-to-net split as freight, with the
                        ' payment method's name as item text.
                        oOrderItemFreight.SetOptionalParameters("pay_1", 1, oOrder.PaymentCost / (1 + (iVat / 100)), iVat / 100)
                        oOrderProducts.Add(oOrderItemFreight)

                        oOrderItemFreight = Nothing
                    End If

                    payData.SetOrderItems(oOrderProducts)
                End If

                iStep = 300
                ' Uses the same credentials and arguments as the API built in ServerCall.
                Dim api = New PaysonIntegration.PaysonApi(oPayson.AgentID, oPayson.Key, oPayson.ApplicationId, oPayson.Test, 50000)
                iStep = 310

                Dim response As PayResponse = api.MakePayRequest(payData)

                iStep = 320
                If response.Success Then
                    iStep = 330

                    ' The Payson token is kept in TransactCardtype and saved on the temporary
                    ' order before the redirect to the payment page built from that token.
                    oOrder.TransactCardtype = response.Token
                    oOrder.TempSave()

                    iStep = 340
                    context.Response.Redirect(api.GetForwardPayUrl(response.Token))
                    iStep = 350
                Else
                    ' On failure, the page content is replaced by one "key: message" line per
                    ' error returned, and the response is ended.
                    context.Response.ClearContent()
                    For Each sError In response.ErrorMessages.Keys
                        context.Response.Write(sError.ToString & ": " & response.ErrorMessages.Item(sError).ToString & vbCrLf)
                    Next
                    context.Response.End()
                End If

                oOrder = Nothing
                oSettings = Nothing
                oPayson = Nothing
                oText = Nothing
                payData = Nothing

            Catch ex As Exception
                Throw New Exception("Unable to start payment (Handlers.Webshop.Payment.Payson.ShopWindow) [" & iStep & "] " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Runs for Payson's notification post. Whatever happens, the Finally block tries to log
        ''' the raw body and whether a paid status was accepted.
        ''' </summary>
        Protected Friend Sub ServerCall(ByRef context As HttpContext)
            Dim iStep As Integer = 0

            Dim bIsValidated As Boolean = False
            Try
                iStep = 10
                Dim oPayson As New DataTypes.Webshop.PaymenttypesCustomer.Settings.Payson

                iStep = 20
                ' The stream is rewound before each read, here and again in the Finally block, so
                ' both reads see the full body.
                context.Request.InputStream.Position = 0
                Dim sIpnMessage As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                iStep = 30
                Dim api = New PaysonIntegration.PaysonApi(oPayson.AgentID, oPayson.Key, oPayson.ApplicationId, oPayson.Test, 50000)
                iStep = 40
                Dim response As PaysonIntegration.Response.ValidateResponse = api.MakeValidateIpnContentRequest(sIpnMessage)

                iStep = 50
                If response.Success Then
                    ' Only COMPLETED or TRANSFERRED statuses change an order. A failed validation
                    ' or any other status leaves orders untouched and is logged with IsValidated
                    ' False.
                    If response.ProcessedIpnMessage.PaymentStatus IsNot Nothing AndAlso (response.ProcessedIpnMessage.PaymentStatus = PaysonIntegration.Utils.PaymentStatus.COMPLETED Or response.ProcessedIpnMessage.PaymentStatus = PaysonIntegration.Utils.PaymentStatus.TRANSFERRED) Then

                        iStep = 100
                        bIsValidated = True

                        Dim oOrder As New DataTypes.Webshop.Order
                        Dim bIsTemp As Boolean = True
                        ' Temporary orders are searched first, then final orders. If neither holds
                        ' the tracking id, the method exits, but the log still shows IsValidated
                        ' True because the flag was already set.
                        If oOrder.TempOrderList.Exists(Function(n) n.OrderGuid = response.ProcessedIpnMessage.TrackingId) Then
                            oOrder = oOrder.TempOrderList.Find(Function(n) n.OrderGuid = response.ProcessedIpnMessage.TrackingId)
                        ElseIf oOrder.OrderList.Exists(Function(n) n.OrderGuid = response.ProcessedIpnMessage.TrackingId) Then
                            bIsTemp = False
                            oOrder = oOrder.OrderList.Find(Function(n) n.OrderGuid = response.ProcessedIpnMessage.TrackingId)
                        Else
                            Exit Sub
                        End If

                        oOrder.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
                        ' A non-numeric purchase id is stored as -1.
                        oOrder.Transact = If(IsNumeric(response.ProcessedIpnMessage.PurchaseId), CLng(response.ProcessedIpnMessage.PurchaseId), -1)
                        oOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.Payed
                        ' A temporary order is saved, turned into a final order whose OrderId
                        ' feeds the confirmation report, and the report is sent to the shop as
                        ' well. An order already in OrderList only has its payment status saved,
                        ' with no new order or report.
                        If bIsTemp Then

                            iStep = 200
                            oOrder.TempSave()

                            iStep = 210
                            oOrder = oOrder.CreateOrder

                            iStep = 250
                            Dim orderReport As New QuasaDex.Reports.Webshop.Order With {
                                .OrderId = oOrder.OrderId,
                                .LanguageId = Me._LanguageId,
                                .ReportType = Reports.Webshop.Order.tReportType.ConfirmationSend,
                                .SendToShop = True
                            }
                            orderReport.CreateReport(False)
                        Else
                            iStep = 300
                            oOrder.SaveOrderPaymentstatus()
                        End If

                        oOrder = Nothing
                    End If
                End If
            Catch ex As Exception
                ' The Finally block still runs, so the notification is logged even when processing
                ' fails.
                Throw New Exception("Unable process servercall (Handlers.Webshop.Payment.Payson.ServerCall) [" & iStep & "] " & ex.Message, ex)
            Finally
                ' Errors while logging are swallowed, so an exception from the main block still
                ' propagates and a successful call is not turned into a failure.
                Try

                    iStep = 1000
                    ' The log folder lies under the site's base folder in paymentlog and is
                    ' created on first use.
                    Dim sLogPath As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                    If Not Directory.Exists(sLogPath) Then
                        Directory.CreateDirectory(sLogPath)
                    End If

                    iStep = 1100
                    Dim content As String = System.DateTime.Now & vbCrLf

                    iStep = 1110
                    context.Request.InputStream.Position = 0
                    ' The body's fields are separated by "&"; replacing it with line breaks puts
                    ' each field on its own line.
                    content += New StreamReader(context.Request.InputStream).ReadToEnd().Replace("&", vbCrLf) & vbCrLf

                    iStep = 1120
                    content += "IsValidated: " & bIsValidated.ToString & vbCrLf

                    iStep = 1130
                    content += "####################################" & vbCrLf

                    iStep = 1140
                    ' There is one log file per day. The date text comes from the current
                    ' culture's short date with "/" replaced by "-".
                    Dim sFile As String = sLogPath & "payson_call_" & System.DateTime.Now.ToShortDateString().Replace("/", "-") & ".txt"

                    iStep = 1150
                    ' A new file is opened with Create, an existing one with Append. Either way
                    ' the entry is written at the end of the file.
                    If Not File.Exists(sFile) Then
                        iStep = 1160
                        Dim fs As FileStream = New FileStream(sFile, FileMode.Create, FileAccess.Write)
                        Dim sw As StreamWriter = New StreamWriter(fs)
                        sw.BaseStream.Seek(0, SeekOrigin.End)
                        sw.WriteLine(content)
                        sw.Close()
                    Else
                        iStep = 1170
                        Dim fs As FileStream = New FileStream(sFile, FileMode.Append, FileAccess.Write)
                        Dim sw As StreamWriter = New StreamWriter(fs)
                        sw.BaseStream.Seek(0, SeekOrigin.End)
                        sw.WriteLine(content)
                        sw.Close()
                    End If
                Catch ex As Exception

                End Try
            End Try
        End Sub
    End Class
End Namespace
