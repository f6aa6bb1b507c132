' Stands in for Handelsbanken Säljfinans: its hosted checkout ("kassa", POST /kassa), the order status
' notice it sends to the shop (OSN) and the web services (POST /ws/AccountService, /ws/InvoiceService:
' getCampaigns, applyForAccountOrder, applyForInvoiceOrder). Written from the project's callers:
' Handlers/Webshop/Payment/Handelsbanken.vb and the Säljfinans client stand-in (stubs/Handelsbanken).
' MACs: key1 = the merchant's key from merchants.txt ("AA:BB:..." hex pairs), k2 = HMAC-SHA1(key1, label),
' mac = Base64(HMAC-SHA1(k2, message)). The kassa checks the shop's mac ("MAC HBF UTHOPP"); for a payment
' a test approved (key = the orderNumber in the shop's xml) it calls the shop's OSN
' ({returnURL's host}/handelsbanken-osn.system.htm, status 2 approved, auth "MAC HBF TILL BUTIK") and
' sends the browser to returnURL with result=yes&status=2&mac ("MAC HBF RETUR" over that URL);
' otherwise to returnURL with result=no. The services decide the same way: approved order numbers
' are accepted, others denied; the campaigns are the merchant's terms in merchants.txt
' ("handelsbanken-campaign <merchant> name;extcampid;payments;minLimit;maxLimit;interestRate;admFee").
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq

Module Handelsbanken
    ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    Sub Handle(ctx As HttpListenerContext, rest As String)
        If rest.StartsWith("ws/") Then Service(ctx) : Return
        Dim f = Form(ctx)
        Dim key = MerchantKey("handelsbanken", f("contract"))
        Dim xml = XElement.Parse(f("xml"))
        Dim orderNo = CStr(xml.Element("reservation").Element("orderNumber"))
        Dim amount = Math.Floor(Double.Parse(CStr(xml.Element("reservation").Element("amount")), Globalization.CultureInfo.InvariantCulture)).ToString("0")
        If key Is Nothing OrElse f("mac") <> Mac(key, "contract=" & f("contract") & "orderNumber=" & orderNo & "amount=" & amount & "ssn=" & CStr(xml.Element("ssn")), "MAC HBF UTHOPP") Then
            Reply(ctx, "Incorrect MAC", 400) : Return
        End If
        Dim url = f("returnURL") & "&result=no&status=4"
        If Approved.ContainsKey(orderNo) Then
            Dim osn = "datum=" & Date.Now.ToString("yyyyMMdd") & "&tid=" & Date.Now.ToString("HHmmss") & "&count=1&avtalsnr=" & f("contract") & "&ordernr=" & orderNo & "&status=2"
            Using http As New Http.HttpClient
                http.GetStringAsync(New Uri(New Uri(f("returnURL")), "/handelsbanken-osn.system.htm") .ToString & "?" & osn & "&auth=" & WebUtility.UrlEncode(Mac(key, osn, "MAC HBF TILL BUTIK"))).Wait()
            End Using
            url = f("returnURL") & "&result=yes&status=2"
            url &= "&mac=" & Mac(key, url, "MAC HBF RETUR")
        End If
        ctx.Response.Redirect(url)
        ctx.Response.Close()
    End Sub

    Function Mac(key As String, message As String, label As String) As String
        Dim key1 = key.Split(":"c).Select(Function(h) Convert.ToByte(h, 16)).ToArray()
        Return Convert.ToBase64String(HMACSHA1.HashData(HMACSHA1.HashData(key1, Encoding.UTF8.GetBytes(label)), Encoding.UTF8.GetBytes(message)))
    End Function

    ''' <summary>The SOAP services: one operation element in the body, merchantId first.</summary>
    Sub Service(ctx As HttpListenerContext)
        Dim op = XDocument.Parse(Body(ctx)).Root.Element(Soap + "Body").Elements().First()
        Dim merchant = CStr(op.Element("merchantId"))
        Dim result As XElement
        Select Case op.Name.LocalName
            Case "getCampaigns"
                result = New XElement("getCampaignsResponse", IO.File.ReadAllLines(IO.Path.Combine(AppContext.BaseDirectory, "merchants.txt")).
                    Select(Function(l) l.Split(" "c)).Where(Function(p) p.Length = 3 AndAlso p(0) = "handelsbanken-campaign" AndAlso p(1) = merchant).
                    Select(Function(p) p(2).Split(";"c)).Select(Function(c) New XElement("accountTerms", New XElement("name", c(0)), New XElement("extcampid", c(1)),
                        New XElement("isCampaign", "false"), New XElement("payments", c(2)), New XElement("minLimit", c(3)), New XElement("maxLimit", c(4)),
                        New XElement("maxAmount", c(4)), New XElement("admFee", c(6)), New XElement("campFee", 0), New XElement("interestRate", c(5)), New XElement("permonth", 0))))
            Case "applyForAccountOrder"
                Dim ok = Approved.ContainsKey(CStr(op.Element("reservation").Element("orderNumber")))
                result = New XElement("applyForAccountOrderResponse", New XElement("decision", If(ok, 0, 1)), New XElement("orderStatus", If(ok, 2, 4)),
                    New XElement("caseNumber", Random.Shared.Next(100000, 999999)))
            Case Else
                Dim ok = Approved.ContainsKey(CStr(op.Element("orderNumber")))
                result = New XElement("applyForInvoiceOrderResponse", New XElement("decision", If(ok, 0, 1)), New XElement("invoiceId", If(ok, CStr(Random.Shared.Next(100000, 999999)), "")))
        End Select
        Reply(ctx, New XElement(Soap + "Envelope", New XElement(Soap + "Body", result)).ToString(SaveOptions.DisableFormatting), 200, "text/xml; charset=utf-8")
    End Sub
End Module
