Imports System.Web
Imports System.Web.HttpContext

Namespace Handlers.Webshop.Payment
    Public Class Handelsbanken
        ''' <summary>
        ''' Pairs a lowest monthly amount with its currency.
        ''' </summary>
        Protected Friend Structure DataGetMonthlyLowest
            Public Property Price As Double
            Public Property Currency As String
        End Structure
        ''' <summary>
        ''' One selectable part-payment option as built by GetPartpaymentList. Extcampid is later
        ''' matched against the provider's campaigns in CreateAccount, and -1 marks the catch-all
        ''' entry appended at the end of the list.
        ''' </summary>
        Protected Friend Structure tPartPayment
            Public Property Extcampid As Integer
            Public Property Name As String
            Public Property Description As String
            Public Property MonthlyPayment As Double
            Public Property Currency As String
        End Structure
        ''' <summary>
        ''' Selects which checkout logo GetLogoLink resolves.
        ''' </summary>
        Protected Friend Enum tLogo
            PartPayment
            Invoice
        End Enum

        ''' <summary>
        ''' Backing field for HandelsbankenSettings. It is created on first access and then reused
        ''' for this instance, so every provider call made by one instance sees the same merchant
        ''' credentials.
        ''' </summary>
        Private _HandelsbankenSettings As DataTypes.Webshop.PaymenttypesCustomer.Settings.Handelsbanken = Nothing
        Protected ReadOnly Property HandelsbankenSettings As DataTypes.Webshop.PaymenttypesCustomer.Settings.Handelsbanken
            Get
                If _HandelsbankenSettings Is Nothing Then _HandelsbankenSettings = New DataTypes.Webshop.PaymenttypesCustomer.Settings.Handelsbanken
                Return _HandelsbankenSettings
            End Get
        End Property
        ''' <summary>
        ''' Backing field for the lazily created shop settings. The class reads it only for
        ''' Currency_Standard when converting prices to SEK.
        ''' </summary>
        Private _SettingsWebshop As DataTypes.Webshop.Settings = Nothing
        Protected ReadOnly Property SettingsWebshop As DataTypes.Webshop.Settings
            Get
                If _SettingsWebshop Is Nothing Then _SettingsWebshop = New DataTypes.Webshop.Settings(True)
                Return _SettingsWebshop
            End Get
        End Property
        ''' <summary>
        ''' Language used for the standard text lookups in descriptions and button captions.
        ''' ShopWindow and ReturnWindow overwrite it from the order they handle, so a value set by
        ''' the caller does not survive those calls.
        ''' </summary>
        Private _LanguageId As Integer
        Public Property LanguageId As Integer
            Get
                Return _LanguageId
            End Get
            Set(value As Integer)
                _LanguageId = value
            End Set
        End Property
        ''' <summary>
        ''' Passed on to the shopping-cart handler when ReturnWindow builds the checkout URL.
        ''' ShopWindow sets it from the query string and ReturnWindow from the domain list.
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
        ''' A merchant ID shorter than two characters switches the provider off for both invoice and
        ''' part payment. Asking for part payment explicitly adds a second check: payment id 12 must
        ''' also appear in the shop's webshop payment list.
        ''' </summary>
        Protected Friend ReadOnly Property IsInUse(Optional ByVal ExpilcitPartpayment As Boolean = False) As Boolean
            Get
                If HandelsbankenSettings.MerchantID.Length < 2 Then
                    Return False
                ElseIf ExpilcitPartpayment Then
                    ' This builds a fresh payment list on each call, so the result reflects the
                    ' current customer configuration and nothing is cached here.
                    If New DataTypes.Webshop.PaymenttypesCustomer().PaymentList(DataTypes.Webshop.PaymenttypesCustomer.tUseFor.Webshop).Exists(Function(n) n.PaymentId = 12) = False Then Return False
                End If
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Default indexer, so instance(True) is the same as IsInUse(True).
        ''' </summary>
        Default Protected Friend ReadOnly Property Item(ByVal ExpilcitPartpayment As Boolean) As Boolean
            Get
                Return IsInUse(ExpilcitPartpayment)
            End Get
        End Property

        ''' <summary>
        ''' Returns a path under /files/css/CheckOutLogo/ ending in the picture of payment type 12
        ''' for part payment or 11 for invoice. It returns an empty string when the matching IsInUse
        ''' check fails.
        ''' </summary>
        Protected Friend ReadOnly Property GetLogoLink(ByVal Type As tLogo) As String
            Get
                Select Case Type
                    Case tLogo.PartPayment
                        ' Part payment uses the stricter IsInUse(True), while the invoice logo
                        ' below only needs the merchant ID check.
                        If IsInUse(True) = False Then Return "" Else Return "/files/css/CheckOutLogo/" & New DataTypes.Webshop.Paymenttypes().PaymentTypes.Find(Function(n) n.PaymentId = 12).Pic
                    Case tLogo.Invoice
                        If IsInUse(False) = False Then Return "" Else Return "/files/css/CheckOutLogo/" & New DataTypes.Webshop.Paymenttypes().PaymentTypes.Find(Function(n) n.PaymentId = 11).Pic
                End Select
                ' Reached only for a tLogo value not handled above.
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Asks the provider for its campaigns and runs the campaign calculator on the price for
        ''' each campaign that can take it, keeping the smallest positive monthly payment in SEK. It
        ''' returns -1 when part payment is off or no campaign gives a positive amount, and returns
        ''' 0 when any exception occurs.
        ''' </summary>
        Protected Friend ReadOnly Property GetMonthlyLowest(ByVal _Price As Double, ByVal _Currency As String) As Double
            Get
                Try
                    If IsInUse(True) = False Then Return -1
                    ' The price is converted to SEK before filtering, because both the campaign
                    ' limits and the calculator work in SEK.
                    If _Currency <> "SEK" Then _Price = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(_Price, _Currency, "SEK")
                    Dim client As se.handelsbanken.saljfinans.ws.AccountClient
                    ' UseBetaTestServer adds the Handelsbanken.TestUrl app setting as the
                    ' endpoint. Otherwise the client uses its own default address. The same switch
                    ' repeats in every method that talks to the provider.
                    If HandelsbankenSettings.UseBetaTestServer Then
                        client = New se.handelsbanken.saljfinans.ws.AccountClient(HandelsbankenSettings.SystemUser, HandelsbankenSettings.SystemPassword, HandelsbankenSettings.MerchantID, System.Configuration.ConfigurationManager.AppSettings("Handelsbanken.TestUrl"))
                    Else
                        client = New se.handelsbanken.saljfinans.ws.AccountClient(HandelsbankenSettings.SystemUser, HandelsbankenSettings.SystemPassword, HandelsbankenSettings.MerchantID)
                    End If
                    ' The -1 start value doubles as the result when no campaign yields a payment.
                    Dim MonthlyLowest As Double = -1
                    ' A campaign qualifies when its MaxLimit covers the price and its MaxAmount is
                    ' either 0, treated as no cap, or covers the price. For example, a price of
                    ' 8000 passes MaxLimit 10000 with MaxAmount 0 but fails MaxAmount 5000.
                    For Each tPart As se.handelsbanken.saljfinans.ws.AccountTerms In client.GetCampaigns().FindAll(Function(n) n.MaxLimit >= _Price And (n.MaxAmount = 0 Or n.MaxAmount >= _Price))
                        Dim calcRequest As New se.handelsbanken.saljfinans.calc.CalcRequest
                        calcRequest.setAmount(_Price)
                        calcRequest.setAdmFee(Convert.ToInt32(tPart.AdmFee))
                        calcRequest.setCampaignFee(Convert.ToDouble(tPart.CampFee))
                        calcRequest.setInterestRate(Convert.ToDouble(tPart.InterestRate))
                        calcRequest.setMinBilling(Convert.ToDouble(tPart.Permonth))
                        ' The calculator request is filled field by field from the campaign terms.
                        ' AdmFee is truncated to an integer, and payment model 1 is used for every
                        ' campaign.
                        calcRequest.setPaymentModel(1)
                        calcRequest.setPayments(tPart.Payments)
                        Dim calcResponse As se.handelsbanken.saljfinans.calc.CalcResponse = (se.handelsbanken.saljfinans.calc.CampaignCalculator.calculateCampaingTerms(calcRequest))
                        If calcResponse.getPaymentPerMonth() > 0 Then
                            ' The test against 1 lets the first positive amount replace the
                            ' initial -1. For example, amounts of 250, 0 and 180 give 250, then
                            ' the 0 is skipped, then 180, so the result is 180.
                            If MonthlyLowest < 1 OrElse calcResponse.getPaymentPerMonth() < MonthlyLowest Then
                                MonthlyLowest = calcResponse.getPaymentPerMonth()
                            End If
                        End If
                        calcResponse = Nothing
                    Next
                    client = Nothing
                    Return MonthlyLowest
                Catch ex As Exception
                    ' Any failure, network or calculation, gives 0 rather than an exception, so
                    ' callers must treat both 0 and -1 as having no figure.
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Cache for GetPartpaymentList. Once filled, later calls return it unchanged whatever
        ''' CountryId and PriceTotal they pass.
        ''' </summary>
        Private _PartPaymentList As List(Of tPartPayment) = Nothing
        ''' <summary>
        ''' Builds the sorted list of part-payment options for a basket total, with HTML
        ''' descriptions in the current language. It is built only when CountryId is 43 and part
        ''' payment is in use; otherwise it returns the existing cache, which may be Nothing. The
        ''' total is assumed to be in the shop's standard currency and is converted to SEK.
        ''' </summary>
        Protected Friend ReadOnly Property GetPartpaymentList(ByVal CountryId As Integer, ByVal PriceTotal As Double) As List(Of tPartPayment)
            Get
                ' intCase records how far the build got and is written into the wrapped exception
                ' message at the bottom.
                Dim intCase As Integer = 0
                Try
                    intCase = 10
                    If _PartPaymentList Is Nothing AndAlso CountryId = 43 AndAlso IsInUse(True) Then
                        intCase = 20
                        _PartPaymentList = New List(Of tPartPayment)
                        intCase = 30
                        ' The total is converted from Currency_Standard, not from a currency
                        ' passed by the caller, so callers must supply the total in the shop's
                        ' standard currency.
                        If SettingsWebshop.Currency_Standard <> "SEK" Then
                            intCase = 40
                            PriceTotal = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(PriceTotal, SettingsWebshop.Currency_Standard, "SEK")
                        End If
                        Dim textStandard As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                        Dim product As New QuasaDex.Handlers.Webshop.ProductHandler
                        Dim cIndex As Integer = 0
                        intCase = 100
                        Dim client As se.handelsbanken.saljfinans.ws.AccountClient
                        If HandelsbankenSettings.UseBetaTestServer Then
                            client = New se.handelsbanken.saljfinans.ws.AccountClient(HandelsbankenSettings.SystemUser, HandelsbankenSettings.SystemPassword, HandelsbankenSettings.MerchantID, System.Configuration.ConfigurationManager.AppSettings("Handelsbanken.TestUrl"))
                        Else
                            client = New se.handelsbanken.saljfinans.ws.AccountClient(HandelsbankenSettings.SystemUser, HandelsbankenSettings.SystemPassword, HandelsbankenSettings.MerchantID)
                        End If
                        intCase = 150
                        Dim NewPartPayment As tPartPayment
                        ' The campaign filter is the same one GetMonthlyLowest uses, so both lists
                        ' agree on which campaigns are eligible for a given SEK amount.
                        For Each tPart As se.handelsbanken.saljfinans.ws.AccountTerms In client.GetCampaigns().FindAll(Function(n) n.MaxLimit >= PriceTotal And (n.MaxAmount = 0 Or n.MaxAmount >= PriceTotal))
                            intCase = 160
                            Dim calcRequest As New se.handelsbanken.saljfinans.calc.CalcRequest
                            calcRequest.setAmount(PriceTotal)
                            calcRequest.setAdmFee(Convert.ToInt32(tPart.AdmFee))
                            calcRequest.setCampaignFee(Convert.ToDouble(tPart.CampFee))
                            calcRequest.setInterestRate(Convert.ToDouble(tPart.InterestRate))
                            calcRequest.setMinBilling(Convert.ToDouble(tPart.Permonth))
                            calcRequest.setPaymentModel(1)
                            calcRequest.setPayments(tPart.Payments)
                            Dim calcResponse As se.handelsbanken.saljfinans.calc.CalcResponse = (se.handelsbanken.saljfinans.calc.CampaignCalculator.calculateCampaingTerms(calcRequest))
                            ' An option is kept when the calculator gives a positive monthly
                            ' amount, or when the campaign has a nonzero Permonth. The Integer or
                            ' Decimal Permonth is converted to Boolean for the Or.
                            If calcResponse.getPaymentPerMonth() > 0 Or tPart.Permonth Then
                                NewPartPayment = New tPartPayment
                                NewPartPayment.Extcampid = tPart.Extcampid
                                NewPartPayment.Currency = "SEK"
                                ' A fixed Permonth campaign shows Permonth plus AdmFee as its
                                ' monthly payment, for example 500 + 29 = 529. Other campaigns
                                ' show the calculator's figure.
                                NewPartPayment.MonthlyPayment = If(tPart.Permonth > 0, Convert.ToDouble(tPart.Permonth + tPart.AdmFee), calcResponse.getPaymentPerMonth())
                                NewPartPayment.Name = tPart.Name
                                ' A single-payment campaign that is not flagged IsCampaign gets
                                ' text 310 only, with no instalment count or price.
                                If tPart.Payments = 1 And Not tPart.IsCampaign Then
                                    NewPartPayment.Description = "<span class=""HandelsbankenPartName"">" & textStandard.Text(0, 310) & "</span>"
                                Else
                                    ' The instalment count for fixed Permonth campaigns is the
                                    ' total divided by Permonth, rounded up. For example, 10000 /
                                    ' 750 = 13.33 gives 14. Otherwise it is the campaign's
                                    ' Payments. The monthly price goes through CurrencyCalculate
                                    ' in place of %%PRICE%% in text 302.
                                    NewPartPayment.Description = "<span class=""HandelsbankenPartName"">" & If(tPart.Permonth > 0, Math.Ceiling(PriceTotal / Convert.ToDouble(tPart.Permonth)), tPart.Payments) & " " & textStandard.Text(0, 309) & " - " & textStandard.Text(0, 302).Replace("%%PRICE%%", product.CurrencyCalculate(NewPartPayment.MonthlyPayment, NewPartPayment.Currency, cIndex)) & "</span>"
                                    ' The interest rate is appended after the closing span only
                                    ' when it is above zero.
                                    If tPart.InterestRate > 0 Then
                                        NewPartPayment.Description = NewPartPayment.Description & " (" & textStandard.Text(0, 301) & " " & tPart.InterestRate & "%)"
                                    End If
                                End If
                                _PartPaymentList.Add(NewPartPayment)
                            End If
                            calcResponse = Nothing
                        Next
                        ' Sorting by MonthlyPayment puts the cheapest monthly option first.
                        _PartPaymentList.Sort(Function(a, b) a.MonthlyPayment.CompareTo(b.MonthlyPayment))
                        intCase = 170
                        ' The catch-all entry is added after the sort, so it always comes last. It
                        ' is marked by Extcampid -1 and keeps a MonthlyPayment of 0.
                        Dim SecificCampaign As New tPartPayment
                        SecificCampaign.Extcampid = -1
                        SecificCampaign.Currency = "SEK"
                        SecificCampaign.Description = "<span class=""HandelsbankenPartName"">" & textStandard.Text(0, 314) & "</span>"
                        _PartPaymentList.Add(SecificCampaign)
                        SecificCampaign = Nothing
                        intCase = 180
                        client = Nothing
                        textStandard = Nothing
                        product = Nothing
                    End If
                    Return _PartPaymentList
                Catch ex As Exception
                    ' A 404 response or a failed connection from the service returns Nothing, so
                    ' the page can hide part payment. Any other error is wrapped with intCase.
                    If ex.Message.IndexOf("HTTP status 404") >= 0 Or ex.Message.IndexOf("A connection attempt failed") >= 0 Then
                        Return Nothing
                    Else
                        Throw New Exception("Unable to calculate monthly costs (Handlers.Webshop.Payment.Handelsbanken.GetPartpaymentList) [" & intCase & "] " & ex.Message, ex)
                    End If
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Applies for an invoice for the order. It converts the amounts to SEK, builds one invoice
        ''' row per cart line plus fees for freight and any shortfall, and stores the returned
        ''' invoice id in tOrder.Transact before TempSave. It returns False on a rejected decision
        ''' or an invalid-SSN reply, and in the second case HandledErrorMessage carries the provider
        ''' text.
        ''' </summary>
        Protected Friend Function CreateInvoice(ByVal tOrder As QuasaDex.DataTypes.Webshop.Order, ByRef HandledErrorMessage As String) As Boolean
            Dim intCase As Integer = 0
            Try
                intCase = 10
                ' The parameterless IsInUse means invoices only need a merchant ID and do not
                ' require payment type 12.
                If IsInUse = False Then Throw New Exception("Handelsbanken/Ecster invoice is not in use for shop!")

                intCase = 20
                ' PriceOriginal is the order total including VAT. After the rows and fees are
                ' summed it is compared with PriceToPay to work out the balancing fee.
                Dim PriceOriginal As Double = tOrder.PriceTotal + tOrder.VatTotal, PriceToPay As Double = 0

                Dim textStandard As New DataTypes.TextsStandard With {.LanguageId = tOrder.LanguageId}

                ' A non-SEK order is switched to SEK in place. Rate becomes SEK per unit of the
                ' shop's standard currency, and the total is multiplied only when that standard
                ' currency is not SEK. Row and freight prices below are always multiplied by
                ' tOrder.Rate, whatever the original currency was.
                If tOrder.Currency <> "SEK" Then
                    intCase = 30
                    tOrder.Currency = "SEK"
                    tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    If tOrder.Currency <> SettingsWebshop.Currency_Standard Then
                        PriceOriginal = PriceOriginal * tOrder.Rate
                    End If
                End If

                intCase = 50
                Dim client As se.handelsbanken.saljfinans.ws.InvoiceClient
                If HandelsbankenSettings.UseBetaTestServer Then
                    client = New se.handelsbanken.saljfinans.ws.InvoiceClient(HandelsbankenSettings.SystemUser, HandelsbankenSettings.SystemPassword, HandelsbankenSettings.MerchantID, System.Configuration.ConfigurationManager.AppSettings("Handelsbanken.TestUrl"))
                Else
                    client = New se.handelsbanken.saljfinans.ws.InvoiceClient(HandelsbankenSettings.SystemUser, HandelsbankenSettings.SystemPassword, HandelsbankenSettings.MerchantID)
                End If

                intCase = 100
                Dim proRows As New List(Of se.handelsbanken.saljfinans.ws.InvoiceRow), fees As New List(Of se.handelsbanken.saljfinans.ws.Fee)
                intCase = 1000
                ' intCase counts up from 1000 per cart line, so a wrapped error shows which line
                ' failed. For example, 1003 means the third line.
                For Each product As DataTypes.Webshop.ShoppingCart In tOrder.TempOrderDetailList
                    intCase += 1
                    ' Unit price including VAT, in SEK. For example, RowPrice 200, RowVat 50,
                    ' Amount 2 and Rate 1 give 100 + 25 = 125 per unit.
                    Dim ProductPriceUnit As Double = ((product.RowPrice / product.Amount) + (product.RowVat / product.Amount)) * tOrder.Rate

                    Dim ProductData As New ProductHandler With {.ProductId = product.ProductId, .LanguageId = tOrder.LanguageId}

                    Dim vatCode As se.handelsbanken.saljfinans.ws.VatCode
                    ' Product VAT percentages 12, 6 and 25 map to the matching codes. Any other
                    ' value, including a missing rate, is sent as V0.
                    Select Case ProductData.VATproduct
                        Case 12
                            vatCode = se.handelsbanken.saljfinans.ws.VatCode.V12
                        Case 6
                            vatCode = se.handelsbanken.saljfinans.ws.VatCode.V6
                        Case 25
                            vatCode = se.handelsbanken.saljfinans.ws.VatCode.V25
                        Case Else
                            vatCode = se.handelsbanken.saljfinans.ws.VatCode.V0
                    End Select

                    ' PriceToPay accumulates unit price times quantity, so per-unit rounding on
                    ' the provider side does not enter this sum.
                    PriceToPay += (ProductPriceUnit * product.Amount)
                    proRows.Add(New se.handelsbanken.saljfinans.ws.InvoiceRow(ProductData.Name, ProductPriceUnit, product.Amount, vatCode, 0, ProductData.Unit, ProductData.ArtNo, Nothing))

                    ProductData = Nothing
                Next
                intCase = 1500
                ' Freight is sent as a fee of type 2, converted with the same Rate as the rows.
                If tOrder.FreightCost > 0 Then
                    intCase = 1510
                    Dim FreightUnit As Double = tOrder.FreightCost * tOrder.Rate
                    PriceToPay += FreightUnit
                    fees.Add(New se.handelsbanken.saljfinans.ws.Fee(2, FreightUnit))
                End If
                intCase = 1550
                ' When the rows and freight add up to less than the order total, the gap goes in
                ' as a type 1 fee so the invoice matches the order. For example, original 1000.00
                ' against 998.99 adds 1.01. A surplus is never subtracted.
                If PriceOriginal > PriceToPay Then
                    intCase = 1560
                    Dim RoundUnit As Double = PriceOriginal - PriceToPay
                    PriceToPay += RoundUnit
                    fees.Add(New se.handelsbanken.saljfinans.ws.Fee(1, RoundUnit))
                End If
                intCase = 1600
                ' The invoice carries the rows and fees and is applied for under the order number,
                ' the customer's OrgNo and email.
                Dim ci As New se.handelsbanken.saljfinans.ws.CreateInvoice(proRows, fees, False)
                Dim request As New se.handelsbanken.saljfinans.ws.ApplyForInvoiceOrderRequest(tOrder.OrderNo, tOrder.OrgNo, tOrder.Mail, ci)
                intCase = 1650
                Dim response As se.handelsbanken.saljfinans.ws.ApplyForInvoiceOrderResponse = client.Apply(request)
                ' Decisions 0 and 2 count as accepted. Only those store the invoice id and save
                ' the order.
                Select Case response.Decision
                    Case 0, 2
                        intCase = 1700
                        If response.InvoiceId.HasValue Then tOrder.Transact = response.InvoiceId.Value
                        intCase = 1800
                        tOrder.TempSave()
                        intCase = 2000
                        proRows = Nothing
                        fees = Nothing
                        client = Nothing
                        ci = Nothing
                        request = Nothing
                        response = Nothing
                        Return True
                    Case Else
                        ' Any other decision returns False without saving, and HandledErrorMessage
                        ' is left untouched.
                        Return False
                End Select
            Catch sce As se.handelsbanken.saljfinans.ws.ServiceCallException
                ' Only the provider's "invalid ssn" reply, matched case-insensitively after
                ' trimming, becomes a handled error. Every other service error is rethrown with
                ' intCase.
                If sce.ErrorMessage.ToLower.Trim = "invalid ssn" Then
                    HandledErrorMessage = sce.ErrorMessage
                    Return False
                Else
                    Throw New Exception("Unable to create invoice at Handelsbanken (Handlers.Webshop.Payment.Handelsbanken.CreateInvoice) ServiceCallException [" & intCase & "] " & sce.Message, sce)
                End If
            Catch ex As Exception
                Throw New Exception("Unable to create invoice at Handelsbanken (Handlers.Webshop.Payment.Handelsbanken.CreateInvoice) [" & intCase & "] " & ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' Applies for a part-payment account for the campaign chosen in
        ''' tOrder.HandelsbankenExtcampid, reserving the order total in SEK. On approval it stores
        ''' the case number and the offset status on the order and saves it. It returns False for
        ''' decision 1 or an invalid-SSN reply.
        ''' </summary>
        Protected Friend Function CreateAccount(ByVal tOrder As QuasaDex.DataTypes.Webshop.Order, ByRef HandledErrorMessage As String) As Boolean
            Dim intCase As Integer = 0
            Try
                intCase = 10
                If IsInUse(True) = False Then Throw New Exception("Handelsbanken/Ecster partpayment is not in use for shop!")
                intCase = 20
                ' Unlike CreateInvoice, the requested amount is just the order total with VAT,
                ' converted the same way when the order is not in SEK.
                Dim PriceToPay As Double = tOrder.PriceTotal + tOrder.VatTotal
                Dim textStandard As New DataTypes.TextsStandard With {.LanguageId = tOrder.LanguageId}

                If tOrder.Currency <> "SEK" Then
                    intCase = 30
                    tOrder.Currency = "SEK"
                    tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    If tOrder.Currency <> SettingsWebshop.Currency_Standard Then
                        PriceToPay = PriceToPay * tOrder.Rate
                    End If
                End If

                intCase = 50
                Dim client As se.handelsbanken.saljfinans.ws.AccountClient
                If HandelsbankenSettings.UseBetaTestServer Then
                    client = New se.handelsbanken.saljfinans.ws.AccountClient(HandelsbankenSettings.SystemUser, HandelsbankenSettings.SystemPassword, HandelsbankenSettings.MerchantID, System.Configuration.ConfigurationManager.AppSettings("Handelsbanken.TestUrl"))
                Else
                    client = New se.handelsbanken.saljfinans.ws.AccountClient(HandelsbankenSettings.SystemUser, HandelsbankenSettings.SystemPassword, HandelsbankenSettings.MerchantID)
                End If
                intCase = 60
                ' The credit limit starts from the chosen campaign's MinLimit. The campaign must
                ' exist in the current campaign list for this lookup to succeed.
                Dim MinimumLimit As Decimal = client.GetCampaigns().Find(Function(n) n.Extcampid = tOrder.HandelsbankenExtcampid).MinLimit
                intCase = 70
                ' When the campaign minimum is below the amount, the limit is raised to the amount
                ' rounded up to the next thousand. For example, 7350 gives 8000, while 4000
                ' against a minimum of 5000 keeps 5000.
                If MinimumLimit < PriceToPay Then MinimumLimit = Math.Ceiling(PriceToPay / 1000) * 1000
                intCase = 100
                ' The reservation ties the order number and amount to the campaign, and it is
                ' wrapped in the account application together with the requested limit.
                Dim reservation As New se.handelsbanken.saljfinans.ws.AccountReservation(tOrder.OrderNo, PriceToPay, tOrder.HandelsbankenExtcampid)
                Dim request As New se.handelsbanken.saljfinans.ws.ApplyForAccountOrderRequest(tOrder.OrgNo, tOrder.Mail, MinimumLimit, 0, reservation)
                intCase = 200
                Dim response As se.handelsbanken.saljfinans.ws.ApplyForAccountOrderResponse = client.ApplyForAccountOrder(request)
                intCase = 300
                ' Decision 1 is treated as a refusal. Every other decision is accepted and saved.
                If response.Decision = 1 Then Return False
                ' Provider order statuses are stored offset by 100, the same offset OSN applies,
                ' so both write into the same TransactStatus range.
                tOrder.TransactStatus = response.OrderStatus + 100
                tOrder.Transact = response.CaseNumber
                tOrder.TempSave()
                Return True
            Catch sce As se.handelsbanken.saljfinans.ws.ServiceCallException
                If sce.ErrorMessage.ToLower.Trim = "invalid ssn" Then
                    HandledErrorMessage = sce.ErrorMessage
                    Return False
                Else
                    Throw New Exception("Unable to create partpayment at Handelsbanken (Handlers.Webshop.Payment.Handelsbanken.CreateAccount) ServiceCallException [" & intCase & "] " & sce.Message, sce)
                End If
            Catch ex As Exception
                Throw New Exception("Unable to create partpayment at Handelsbanken (Handlers.Webshop.Payment.Handelsbanken.CreateAccount) [" & intCase & "] " & ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' Writes an HTML page whose form posts the part-payment application to the provider's
        ''' checkout page and submits itself through script. The form fields are the merchant ID,
        ''' the action, a return URL carrying the order GUID, the account request XML and a MAC. It
        ''' exits without output when the current cart has no temporary order.
        ''' </summary>
        Protected Friend Sub ShopWindow(ByRef context As HttpContext)
            Dim intCase As Integer = 0
            Try
                intCase = 10
                If IsInUse(True) = False Then Throw New Exception("Handelsbanken/Ecster partpayment is not in use for shop!")

                Dim tOrder As New DataTypes.Webshop.Order
                ' The temporary order is found through the current cart's GUID, so this only works
                ' within the shopper's own session.
                Dim CartGuid As String = New QuasaDex.Handlers.Webshop.ShoppingCartHandler().CartGuid(False)
                If tOrder.TempOrderList.Exists(Function(n) n.OrderGuid = CartGuid) = False Then Exit Sub

                intCase = 20
                tOrder = tOrder.TempOrderList.Find(Function(n) n.OrderGuid = CartGuid)

                intCase = 30
                ' The order's language overrides LanguageId for the button text at the end.
                _LanguageId = tOrder.LanguageId
                If context.Request.QueryString("ismobile") IsNot Nothing Then _IsMobile = context.Request.QueryString("ismobile")

                intCase = 40
                Dim Sweshop As New DataTypes.Webshop.Settings(True)
                ' This local settings object shadows the HandelsbankenSettings property for the
                ' rest of the method. CalculateMac, however, still reads the MacKey from the
                ' property.
                Dim HandelsbankenSettings As New DataTypes.Webshop.PaymenttypesCustomer.Settings.Handelsbanken
                intCase = 50
                context.Response.Write("<html>" & vbCrLf)
                context.Response.Write("<head>" & vbCrLf)
                context.Response.Write("<title>Start payment</title>" & vbCrLf)
                context.Response.Write("</head>" & vbCrLf)
                context.Response.Write("<body>" & vbCrLf)
                intCase = 100
                ' The Handelsbanken.KassaUrl app setting is the form target, replaced by
                ' Handelsbanken.KassaTestUrl when the beta switch is on.
                Dim Url As String = System.Configuration.ConfigurationManager.AppSettings("Handelsbanken.KassaUrl")
                If HandelsbankenSettings.UseBetaTestServer Then Url = System.Configuration.ConfigurationManager.AppSettings("Handelsbanken.KassaTestUrl")
                context.Response.Write("<form id=""starthbform"" name=""starthbform"" method=""post"" action=""" & Url & """>" & vbCrLf)
                intCase = 200
                ' The SEK conversion here follows the same rule as CreateInvoice and
                ' CreateAccount.
                Dim PriceTotal As Double = tOrder.PriceTotal + tOrder.VatTotal

                If tOrder.Currency <> "SEK" Then
                    intCase = 30
                    tOrder.Currency = "SEK"
                    tOrder.Rate = New DataTypes.Webshop.CurrencyRate().ExchangeCalculation(1, SettingsWebshop.Currency_Standard, tOrder.Currency)
                    If tOrder.Currency <> SettingsWebshop.Currency_Standard Then
                        PriceTotal = PriceTotal * tOrder.Rate
                    End If
                End If

                intCase = 250
                ' The XML request carries the order number, the SEK amount and currency, and the
                ' applicant's city in upper case, zip, email and OrgNo as SSN.
                Dim AccountRequest As New se.handelsbanken.saljfinans.checkout.AccountRequest(HandelsbankenSettings.MerchantID, New se.handelsbanken.saljfinans.checkout.AccountReservation(tOrder.OrderNo, PriceTotal) With {.Currency = tOrder.Currency}) With {.Applicant = New se.handelsbanken.saljfinans.checkout.Applicant With {.City = tOrder.PostCity.ToUpper, .Zip = tOrder.PostZip}, .Email = tOrder.Mail, .Ssn = tOrder.OrgNo}
                Dim NVPs As New List(Of FieldsValues)
                NVPs.Add(New FieldsValues With {.Name = "contract", .Value = HandelsbankenSettings.MerchantID})
                NVPs.Add(New FieldsValues With {.Name = "action", .Value = "3"})
                ' The order GUID in the og parameter is how ReturnWindow finds the order again
                ' when the shopper comes back.
                NVPs.Add(New FieldsValues With {.Name = "returnURL", .Value = Functions3DG.URL.GetFullHost(True, True) & "/returnshophandelsbanken.system.htm?og=" & tOrder.OrderGuid})
                ' The XML is HTML-encoded because it is placed inside a quoted value attribute.
                NVPs.Add(New FieldsValues With {.Name = "xml", .Value = context.Server.HtmlEncode(AccountRequest.GetXml())})
                ' The MAC text joins the field names and values without separators, and the amount
                ' is floored to whole units. For example, contract X, order 1001, 1234.56 and ssn
                ' Y give "contract=XorderNumber=1001amount=1234ssn=Y".
                NVPs.Add(New FieldsValues With {.Name = "mac", .Value = CalculateMac("contract=" & HandelsbankenSettings.MerchantID & "orderNumber=" & tOrder.OrderNo & "amount=" & CDbl(Math.Floor(PriceTotal)).ToString("0") & "ssn=" & tOrder.OrgNo, "MAC HBF UTHOPP")})
                For Each itm As FieldsValues In NVPs
                    context.Response.Write("<input type=""hidden"" name=""" & itm.Name & """ value=""" & itm.Value & """ />" & vbCrLf)
                Next
                context.Response.Write("<input type=""submit"" value=""" & New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}.Text(315, 0) & """ />" & vbCrLf)
                context.Response.Write("</form>" & vbCrLf)
                ' Script submits the form at once. The visible submit button is the fallback when
                ' script does not run.
                context.Response.Write("<script type=""text/javascript"">" & vbCrLf)
                context.Response.Write("document.starthbform.submit();" & vbCrLf)
                context.Response.Write("</script>" & vbCrLf)
                context.Response.Write("</body>" & vbCrLf)
                context.Response.Write("</html>" & vbCrLf)

                tOrder = Nothing
                HandelsbankenSettings = Nothing
            Catch ex As Exception
                Throw New Exception("Unable to start payment (Handlers.Webshop.Payment.Handelsbanken.ShopWindow) [" & intCase & "] " & ex.Message, ex)
            End Try
        End Sub
        ''' <summary>
        ''' A name and value pair written out as one hidden form input.
        ''' </summary>
        Private Structure FieldsValues
            Public Property Name As String
            Public Property Value As String
        End Structure
        ''' <summary>
        ''' Handles the shopper's return from the provider and writes a page that redirects after
        ''' 1.5 seconds. With result=yes the return URL's MAC must match and the target is the
        ''' checkout's finished step for the order. Any other result goes back to the checkout
        ''' start. A missing result or status, or a MAC mismatch, throws.
        ''' </summary>
        Protected Friend Sub ReturnWindow(ByRef context As HttpContext)
            Dim intCase As Integer = 0
            Try
                Dim ThisOrderGuid As String
                intCase = 10
                If context.Request.QueryString("result") Is Nothing OrElse context.Request.QueryString("status") Is Nothing OrElse context.Request.QueryString("result").ToString.Length = 0 OrElse context.Request.QueryString("status").ToString.Length = 0 Then Throw New Exception("Param missing or empty")
                intCase = 20
                Dim RedirectURL As String = ""
                ' og is the order GUID that ShopWindow placed in the return URL.
                ThisOrderGuid = context.Request.QueryString("og")

                intCase = 30
                ' The mobile flag comes from the domain list entry for the current host. A host
                ' not in the list gives False.
                _IsMobile = If(New DataTypes.Site.Domains().dnl.Find(Function(n) n.Domain = Functions3DG.URL.GetFullHost(False, False))?.Mobile, False)
                intCase = 50
                If context.Request.QueryString("result").ToString.ToLower = "yes" Then
                    intCase = 100
                    If context.Request.QueryString("mac") Is Nothing OrElse context.Request.QueryString("mac").ToString.Length = 0 Then Throw New Exception("Param missing or empty")
                    intCase = 110
                    ' Spaces are turned back into '+', because URL decoding turns a Base64 '+'
                    ' into a space.
                    Dim CheckMac As String = HttpContext.Current.Server.UrlDecode(context.Request.QueryString("mac")).Replace(" ", "+")
                    ' The expected MAC is computed over the full raw URL with the "&mac=..." part
                    ' cut out. This only works when mac is not the first parameter and its raw
                    ' form matches the query value after the same space-to-plus replacement.
                    Dim CalculatedMac As String = CalculateMac(Functions3DG.URL.GetFullRawURL(True, True).Replace("&mac=" & context.Request.QueryString("mac").Replace(" ", "+"), ""), "MAC HBF RETUR")
                    If CheckMac <> CalculatedMac Then
                        Throw New Exception("Unable to match MAC for URL ")
                    End If
                    intCase = 120
                    ' The temporary order is tried first and the completed order list is the
                    ' fallback, since the order may already have been created by the OSN
                    ' notification.
                    _LanguageId = If(New DataTypes.Webshop.Order().TempOrderList.Find(Function(n) n.OrderGuid = ThisOrderGuid), New DataTypes.Webshop.Order().OrderList.Find(Function(n) n.OrderGuid = ThisOrderGuid)).LanguageId
                    RedirectURL = Functions3DG.URL.GetFullHost(True, True) & New QuasaDex.Handlers.Webshop.ShoppingCartHandler() With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}.URL_Checkout.Replace("~", "") & "?step=finished&og=" & ThisOrderGuid
                Else
                    intCase = 200
                    ' On a cancel or failure only the temporary order list is searched. An unknown
                    ' GUID throws here and is wrapped below.
                    _LanguageId = New DataTypes.Webshop.Order().TempOrderList.Find(Function(n) n.OrderGuid = ThisOrderGuid).LanguageId
                    RedirectURL = Functions3DG.URL.GetFullHost(True, True) & New QuasaDex.Handlers.Webshop.ShoppingCartHandler() With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}.URL_Checkout.Replace("~", "")
                End If
                If RedirectURL.Length = 0 Then Throw New Exception("Missing URL for redirect.")

                context.Response.Write("<html>" & vbCrLf)
                context.Response.Write("<head>" & vbCrLf)
                context.Response.Write("<title>Return from payment</title>" & vbCrLf)
                context.Response.Write("</head>" & vbCrLf)
                context.Response.Write("<body>" & vbCrLf)
                context.Response.Write("<script type=""text/javascript"">" & vbCrLf)
                ' The redirect URL is written straight into the script and the link.
                context.Response.Write("setTimeout(function(){ window.location='" & RedirectURL & "';},1500);" & vbCrLf)
                context.Response.Write("</script>" & vbCrLf)
                context.Response.Write("<a href=""" & RedirectURL & """>" & New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}.Text(315, 0) & "</a>" & vbCrLf)
                context.Response.Write("</body>" & vbCrLf)
                context.Response.Write("</html>" & vbCrLf)
            Catch ex As Exception
                Throw New Exception("Unable to redirect after payment (Handlers.Webshop.Payment.Handelsbanken.ReturnWindow) [" & Functions3DG.URL.GetFullRawURL(True, True) & "] [" & intCase & "] " & ex.Message, ex)
            End Try
        End Sub
        ''' <summary>
        ''' Two-stage HMAC-SHA1. The configured MAC key, parsed by makeKey, signs the label string
        ''' to derive a second key, and that key signs the UTF-8 message, which is returned as
        ''' Base64. The label keeps the MACs for the outgoing form, the return URL and the
        ''' notification distinct under one key.
        ''' </summary>
        Private Function CalculateMac(ByVal S As String, ByVal K2String As String) As String
            Dim key1 As Byte() = makeKey(HandelsbankenSettings.MacKey)
            Dim hmacK1 As New System.Security.Cryptography.HMACSHA1(key1)
            Dim key2 As Byte() = hmacK1.ComputeHash(System.Text.Encoding.UTF8.GetBytes(K2String))
            Dim hmacK2 As New System.Security.Cryptography.HMACSHA1(key2)
            Return Convert.ToBase64String(hmacK2.ComputeHash(System.Text.Encoding.UTF8.GetBytes(S)))
        End Function

        ''' <summary>
        ''' Parses a hex key written as two-digit pairs with one separator character after each
        ''' pair. Only the first two characters of every three-character group are read.
        ''' </summary>
        Private Function makeKey(ByVal hexString As String) As Byte()
            ' The array bound uses floating division rounded to Integer. For example, a length of
            ' 8 gives 8/3 - 1 = 1.67, which becomes 2, so three bytes are read at offsets 0, 3 and
            ' 6.
            Dim bytes(hexString.Length / 3 - 1) As Byte
            Dim j As Integer = 0
            For i As Integer = 0 To hexString.Length - 1 Step 3
                bytes(j) = Convert.ToByte(hexString.Substring(i, 2), 16)
                j = j + 1
            Next
            Return bytes
        End Function

        ''' <summary>
        ''' Handles the provider's status notification. It checks the auth MAC over the listed query
        ''' values, finds the order by number in the temporary list and then the completed list, and
        ''' stores the status offset by 100. For temporary orders in an accepted status it creates
        ''' the real order and sends the confirmation report to the shop. The reply is the order
        ''' number plus OK, OGILTIG or FEL, and every call is logged.
        ''' </summary>
        Protected Friend Sub OSN(ByRef context As HttpContext)
            Dim MacString As String = ""
            ' The received MAC is read before the Try so that the Finally log can show it.
            Dim MacStringOriginal As String = HttpContext.Current.Server.UrlDecode(context.Request.QueryString("auth")).Replace(" ", "+")
            Try
                ' The signed text is rebuilt from the six query values in a fixed order with '&'
                ' separators. Any other parameters are not covered by the MAC.
                MacString = CalculateMac("datum=" & context.Request.QueryString("datum") & "&tid=" & context.Request.QueryString("tid") & "&count=" & context.Request.QueryString("count") & "&avtalsnr=" & context.Request.QueryString("avtalsnr") & "&ordernr=" & context.Request.QueryString("ordernr") & "&status=" & context.Request.QueryString("status"), "MAC HBF TILL BUTIK")
                Dim OrderNo As Long = context.Request.QueryString("ordernr")
                Dim intStatus As Integer = context.Request.QueryString("status")

                ' A mismatch replies FEL without touching any order. The Finally block still logs
                ' the call.
                If MacStringOriginal <> MacString Then
                    context.Response.Write(OrderNo.ToString & " FEL")
                    Return
                End If

                Dim tOrder As New DataTypes.Webshop.Order
                Dim IsTempOrder As Boolean = True
                ' Temporary orders are checked first. A completed order is only updated if no
                ' temporary order has that number.
                If tOrder.TempOrderList.Exists(Function(n) n.OrderNo = OrderNo) Then
                    tOrder = tOrder.TempOrderList.Find(Function(n) n.OrderNo = OrderNo)
                Else
                    If tOrder.OrderList.Exists(Function(n) n.OrderNo = OrderNo) Then
                        IsTempOrder = False
                        tOrder = tOrder.OrderList.Find(Function(n) n.OrderNo = OrderNo)
                    End If
                End If

                ' An OrderNo of 0 is treated as the number matching neither list.
                If tOrder.OrderNo = 0 Then
                    context.Response.Write(OrderNo.ToString & " OGILTIG")

                Else
                    ' The same +100 offset as CreateAccount keeps provider statuses in the
                    ' Handelsbanken range of tTransactStatus.
                    tOrder.TransactStatus = intStatus + 100

                    If IsTempOrder Then
                        tOrder.TempSave()
                        ' Only these six statuses turn the temporary order into a real order. Any
                        ' other status is only saved on the temporary order.
                        If tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.HandelsbankenExamination Or tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.HandelsbankenApproved Or tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.HandelsbankenReady Or tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.HandelsbankenPartialDelivery Or tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.HandelsbankenCompleteDelivery Or tOrder.TransactStatus = DataTypes.Webshop.Order.tTransactStatus.HandelsbankenTime Then
                            tOrder = tOrder.CreateOrder
                            Dim Report As New QuasaDex.Reports.Webshop.Order With {.OrderId = tOrder.OrderId, .LanguageId = tOrder.LanguageId, .ReportType = QuasaDex.Reports.Webshop.Order.tReportType.ConfirmationSend, .SendToShop = True}
                            Report.CreateReport(False)
                        End If
                    Else
                        ' For an order that already exists, only the payment status is saved, and
                        ' no new order or report is created.
                        tOrder.SaveOrderPaymentstatus()
                    End If

                    context.Response.Write(OrderNo.ToString & " OK") 'Svarar med ordernummer och OK 

                End If
                tOrder = Nothing
            Catch ex As Exception
                ' Any failure during processing, including non-numeric ordernr or status, replies
                ' FEL.
                context.Response.Write(context.Request.QueryString("ordernr").ToString & " FEL") 'Svarar med ordernummer och FEL
            Finally
                Try
                    ' The log is written in Finally, so MAC failures, unknown orders and errors
                    ' are all recorded. Any error while logging is swallowed, so it never changes
                    ' the reply.
                    Dim FilePath As String = System.Web.HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
                    If Not System.IO.Directory.Exists(FilePath) Then System.IO.Directory.CreateDirectory(FilePath)

                    ' Each entry holds the time, every query parameter, both MACs and whether they
                    ' matched.
                    Dim LogString As String = Date.Now & vbCrLf

                    For Each str As String In context.Request.QueryString.Keys
                        LogString &= str & " = " & context.Request.QueryString(str) & vbCrLf
                    Next

                    LogString &= " === *** === " & vbCrLf
                    LogString &= "MAC calculated = " & MacString & vbCrLf
                    LogString &= "MAC param = " & MacStringOriginal & vbCrLf
                    LogString &= "MAC MATCH = " & If(MacString = MacStringOriginal, "YES", "NO") & vbCrLf
                    LogString &= " === *** === " & vbCrLf
                    LogString &= "####################################" & vbCrLf

                    ' There is one log file per day. The name comes from the short date with '/'
                    ' replaced by '-', so its format depends on the server culture.
                    FilePath &= "handelsbanken_call_" & Date.Now.ToShortDateString.Replace("/", "-") & ".txt"
                    ' Both branches append at the end of the file. Create is used when the file is
                    ' missing and Append when it exists.
                    If Not IO.File.Exists(FilePath) Then
                        Dim fs As New IO.FileStream(FilePath, IO.FileMode.Create, IO.FileAccess.Write)
                        Dim sw As New IO.StreamWriter(fs)
                        sw.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sw.WriteLine(LogString)
                        sw.Close()
                    Else
                        Dim fs As New IO.FileStream(FilePath, IO.FileMode.Append, IO.FileAccess.Write)
                        Dim sw As New IO.StreamWriter(fs)
                        sw.BaseStream.Seek(0, IO.SeekOrigin.End)
                        sw.WriteLine(LogString)
                        sw.Close()
                    End If
                Catch ex As Exception

                End Try
            End Try
        End Sub
    End Class
End Namespace
