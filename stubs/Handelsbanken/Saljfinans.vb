' Stands in for Handelsbanken's Säljfinans client library se.handelsbanken.saljfinans (web-service
' clients, campaign calculator, hosted-checkout XML). Written from the project's callers
' (Handlers/Webshop/Payment/Handelsbanken.vb; CheckOutHandler_Details.vb only imports it); it holds
' only what they use. The server is the address in the appSettings key "Handelsbanken.BaseUrl" (a
' base address handed to a client is used only when the key is not set). Calls are SOAP 1.1 posts to
' {base}/ws/AccountService and {base}/ws/InvoiceService with HTTP Basic auth user:password.
Imports System.Configuration
Imports System.Globalization
Imports System.Net
Imports System.Xml.Linq

Namespace se.handelsbanken.saljfinans.ws
    Public MustInherit Class ServiceClient
        Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Private ReadOnly _user, _password, _baseUrl, _service As String
        Protected ReadOnly MerchantId As String

        Protected Sub New(service As String, user As String, password As String, merchantId As String, baseUrl As String)
            _service = service : _user = user : _password = password : Me.MerchantId = merchantId : _baseUrl = baseUrl
        End Sub

        ''' <summary>Posts one operation; returns its response element. A SOAP fault becomes a ServiceCallException.</summary>
        Protected Function CallService(operation As String, ParamArray content() As Object) As XElement
            Dim url = ConfigurationManager.AppSettings("Handelsbanken.BaseUrl")
            If String.IsNullOrEmpty(url) Then url = _baseUrl
            If String.IsNullOrEmpty(url) Then Throw New ConfigurationErrorsException("appSettings key Handelsbanken.BaseUrl is not set")
            Dim envelope As New XElement(Soap + "Envelope", New XElement(Soap + "Body",
                New XElement(operation, New XElement("merchantId", MerchantId), content)))
            Dim req = CType(WebRequest.Create(url.TrimEnd("/"c) & "/ws/" & _service), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "text/xml; charset=utf-8"
            req.Headers("SOAPAction") = """" & operation & """"
            req.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(_user & ":" & _password))
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
            Dim status As HttpStatusCode, reason, text As String
            Try
                Using resp = CType(req.GetResponse(), HttpWebResponse), r As New IO.StreamReader(resp.GetResponseStream())
                    status = resp.StatusCode : reason = resp.StatusDescription : text = r.ReadToEnd()
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Dim resp = CType(ex.Response, HttpWebResponse)
                status = resp.StatusCode : reason = resp.StatusDescription
                Using r As New IO.StreamReader(resp.GetResponseStream())
                    text = r.ReadToEnd()
                End Using
            End Try
            Dim body As XElement = Nothing
            Try
                body = XDocument.Parse(text).Root.Element(Soap + "Body")
            Catch ex As Exception When status <> HttpStatusCode.OK
            End Try
            Dim fault = body?.Element(Soap + "Fault")
            If fault IsNot Nothing Then Throw New ServiceCallException(CStr(fault.Element("faultstring")))
            If status <> HttpStatusCode.OK OrElse body Is Nothing Then Throw New InvalidOperationException("The request failed with HTTP status " & CInt(status) & ": " & reason & ".")
            Return body.Elements().First()
        End Function

        Protected Shared Function Num(d As Decimal) As String
            Return d.ToString(CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class AccountClient
        Inherits ServiceClient
        Public Sub New(user As String, password As String, merchantId As String)
            MyBase.New("AccountService", user, password, merchantId, Nothing)
        End Sub
        Public Sub New(user As String, password As String, merchantId As String, baseUrl As String)
            MyBase.New("AccountService", user, password, merchantId, baseUrl)
        End Sub

        Public Function GetCampaigns() As List(Of AccountTerms)
            Return CallService("getCampaigns").Elements("accountTerms").Select(Function(e) New AccountTerms With {
                .Name = CStr(e.Element("name")), .Extcampid = CInt(e.Element("extcampid")), .IsCampaign = CBool(e.Element("isCampaign")),
                .Payments = CInt(e.Element("payments")), .MinLimit = CDec(e.Element("minLimit")), .MaxLimit = CDec(e.Element("maxLimit")),
                .MaxAmount = CDec(e.Element("maxAmount")), .AdmFee = CDec(e.Element("admFee")), .CampFee = CDec(e.Element("campFee")),
                .InterestRate = CDec(e.Element("interestRate")), .Permonth = CDec(e.Element("permonth"))}).ToList()
        End Function

        Public Function ApplyForAccountOrder(req As ApplyForAccountOrderRequest) As ApplyForAccountOrderResponse
            Dim r = CallService("applyForAccountOrder", New XElement("ssn", req.Ssn), New XElement("email", req.Email),
                New XElement("limit", Num(req.Limit)), New XElement("option", req.Option1),
                New XElement("reservation", New XElement("orderNumber", req.Reservation.OrderNo),
                    New XElement("amount", Num(req.Reservation.Amount)), New XElement("extcampid", req.Reservation.Extcampid)))
            Return New ApplyForAccountOrderResponse With {.Decision = CInt(r.Element("decision")),
                .OrderStatus = CInt(r.Element("orderStatus")), .CaseNumber = CLng(r.Element("caseNumber"))}
        End Function
    End Class

    Public Class InvoiceClient
        Inherits ServiceClient
        Public Sub New(user As String, password As String, merchantId As String)
            MyBase.New("InvoiceService", user, password, merchantId, Nothing)
        End Sub
        Public Sub New(user As String, password As String, merchantId As String, baseUrl As String)
            MyBase.New("InvoiceService", user, password, merchantId, baseUrl)
        End Sub

        Public Function Apply(req As ApplyForInvoiceOrderRequest) As ApplyForInvoiceOrderResponse
            Dim inv = req.Invoice
            Dim r = CallService("applyForInvoiceOrder", New XElement("orderNumber", req.OrderNo), New XElement("ssn", req.Ssn),
                New XElement("email", req.Email), New XElement("invoice",
                    New XElement("rows", inv.Rows.Select(Function(x) New XElement("row", New XElement("name", x.Name),
                        New XElement("unitPrice", Num(x.UnitPrice)), New XElement("quantity", x.Quantity), New XElement("vat", x.Vat.ToString().Substring(1)),
                        New XElement("discount", Num(x.Discount)), New XElement("unit", x.Unit), New XElement("artNo", x.ArtNo)))),
                    New XElement("fees", inv.Fees.Select(Function(f) New XElement("fee", New XElement("type", f.Type), New XElement("amount", Num(f.Amount))))),
                    New XElement("flag", If(inv.Flag, "true", "false"))))
            Dim id = r.Element("invoiceId")
            Return New ApplyForInvoiceOrderResponse With {.Decision = CInt(r.Element("decision")),
                .InvoiceId = If(id Is Nothing OrElse id.Value = "", CType(Nothing, Long?), CLng(id))}
        End Function
    End Class

    Public Class AccountTerms
        Public Property Name As String
        Public Property Extcampid As Integer
        Public Property IsCampaign As Boolean
        Public Property Payments As Integer
        Public Property MinLimit As Decimal
        Public Property MaxLimit As Decimal
        Public Property MaxAmount As Decimal
        Public Property AdmFee As Decimal
        Public Property CampFee As Decimal
        Public Property InterestRate As Decimal
        Public Property Permonth As Decimal
    End Class

    Public Enum VatCode
        V0
        V6
        V12
        V25
    End Enum

    Public Class InvoiceRow
        Friend ReadOnly Name, Unit, ArtNo As String
        Friend ReadOnly UnitPrice, Discount As Decimal
        Friend ReadOnly Quantity As Integer
        Friend ReadOnly Vat As VatCode
        Public Sub New(name As String, unitPriceInclVat As Decimal, quantity As Integer, vat As VatCode, discount As Decimal, unit As String, artNo As String, extra As Object)
            Me.Name = name : UnitPrice = unitPriceInclVat : Me.Quantity = quantity : Me.Vat = vat : Me.Discount = discount : Me.Unit = unit : Me.ArtNo = artNo
        End Sub
    End Class

    Public Class Fee
        Friend ReadOnly Type As Integer
        Friend ReadOnly Amount As Decimal
        ''' <summary>type 1 = rounding difference, 2 = freight.</summary>
        Public Sub New(type As Integer, amount As Decimal)
            Me.Type = type : Me.Amount = amount
        End Sub
    End Class

    Public Class CreateInvoice
        Friend ReadOnly Rows As List(Of InvoiceRow)
        Friend ReadOnly Fees As List(Of Fee)
        Friend ReadOnly Flag As Boolean
        Public Sub New(rows As List(Of InvoiceRow), fees As List(Of Fee), flag As Boolean)
            Me.Rows = rows : Me.Fees = fees : Me.Flag = flag
        End Sub
    End Class

    Public Class ApplyForInvoiceOrderRequest
        Friend ReadOnly OrderNo As Long
        Friend ReadOnly Ssn, Email As String
        Friend ReadOnly Invoice As CreateInvoice
        Public Sub New(orderNo As Long, ssn As String, email As String, invoice As CreateInvoice)
            Me.OrderNo = orderNo : Me.Ssn = ssn : Me.Email = email : Me.Invoice = invoice
        End Sub
    End Class

    Public Class ApplyForInvoiceOrderResponse
        Public Property Decision As Integer
        Public Property InvoiceId As Long?
    End Class

    Public Class AccountReservation
        Friend ReadOnly OrderNo As Long
        Friend ReadOnly Amount As Decimal
        Friend ReadOnly Extcampid As Integer
        Public Sub New(orderNo As Long, amount As Decimal, extcampid As Integer)
            Me.OrderNo = orderNo : Me.Amount = amount : Me.Extcampid = extcampid
        End Sub
    End Class

    Public Class ApplyForAccountOrderRequest
        Friend ReadOnly Ssn, Email As String
        Friend ReadOnly Limit As Decimal
        Friend ReadOnly Option1 As Integer
        Friend ReadOnly Reservation As AccountReservation
        Public Sub New(ssn As String, email As String, limit As Decimal, option1 As Integer, reservation As AccountReservation)
            Me.Ssn = ssn : Me.Email = email : Me.Limit = limit : Me.Option1 = option1 : Me.Reservation = reservation
        End Sub
    End Class

    Public Class ApplyForAccountOrderResponse
        Public Property Decision As Integer
        Public Property OrderStatus As Integer
        Public Property CaseNumber As Long
    End Class

    Public Class ServiceCallException
        Inherits Exception
        Public ReadOnly Property ErrorMessage As String
        Public Sub New(errorMessage As String)
            MyBase.New("Service call failed: " & errorMessage)
            Me.ErrorMessage = If(errorMessage, "")
        End Sub
    End Class
End Namespace

Namespace se.handelsbanken.saljfinans.calc
    Public Class CalcRequest
        Friend Amount, CampaignFee, InterestRate, MinBilling As Double
        Friend AdmFee, PaymentModel, Payments As Integer
        Public Sub setAmount(v As Double)
            Amount = v
        End Sub
        Public Sub setAdmFee(v As Integer)
            AdmFee = v
        End Sub
        Public Sub setCampaignFee(v As Double)
            CampaignFee = v
        End Sub
        Public Sub setInterestRate(v As Double)
            InterestRate = v
        End Sub
        Public Sub setMinBilling(v As Double)
            MinBilling = v
        End Sub
        Public Sub setPaymentModel(v As Integer)
            PaymentModel = v
        End Sub
        Public Sub setPayments(v As Integer)
            Payments = v
        End Sub
    End Class

    Public Class CalcResponse
        Private ReadOnly _perMonth As Double
        Friend Sub New(perMonth As Double)
            _perMonth = perMonth
        End Sub
        Public Function getPaymentPerMonth() As Double
            Return _perMonth
        End Function
    End Class

    Public NotInheritable Class CampaignCalculator
        ''' <summary>Annuity on amount plus campaign fee at the yearly interest rate, plus the monthly
        ''' administration fee, at least the minimum billing; 0 when the terms have no payments.</summary>
        Public Shared Function calculateCampaingTerms(req As CalcRequest) As CalcResponse
            If req.Payments <= 0 Then Return New CalcResponse(0)
            Dim sum = req.Amount + req.CampaignFee
            Dim r = req.InterestRate / 100 / 12
            Dim pay = If(r = 0, sum / req.Payments, sum * r / (1 - Math.Pow(1 + r, -req.Payments))) + req.AdmFee
            Return New CalcResponse(Math.Ceiling(Math.Max(pay, req.MinBilling)))
        End Function
    End Class
End Namespace

Namespace se.handelsbanken.saljfinans.checkout
    Public Class Applicant
        Public Property City As String
        Public Property Zip As String
    End Class

    Public Class AccountReservation
        Friend ReadOnly OrderNo As Long
        Friend ReadOnly Amount As Double
        Public Property Currency As String
        Public Sub New(orderNo As Long, amount As Double)
            Me.OrderNo = orderNo : Me.Amount = amount
        End Sub
    End Class

    ''' <summary>The application handed to the hosted checkout ("kassa") in its form field xml.</summary>
    Public Class AccountRequest
        Private ReadOnly _merchantId As String
        Private ReadOnly _reservation As AccountReservation
        Public Property Applicant As Applicant
        Public Property Email As String
        Public Property Ssn As String
        Public Sub New(merchantId As String, reservation As AccountReservation)
            _merchantId = merchantId : _reservation = reservation
        End Sub
        Public Function GetXml() As String
            Return New XElement("accountRequest", New XElement("merchantId", _merchantId), New XElement("ssn", Ssn), New XElement("email", Email),
                If(Applicant Is Nothing, Nothing, New XElement("applicant", New XElement("city", Applicant.City), New XElement("zip", Applicant.Zip))),
                New XElement("reservation", New XElement("orderNumber", _reservation.OrderNo),
                    New XElement("amount", _reservation.Amount.ToString(CultureInfo.InvariantCulture)), New XElement("currency", _reservation.Currency))).ToString(SaveOptions.DisableFormatting)
        End Function
    End Class
End Namespace
