' Stands in for Klarna's .NET library Klarna.Core (the legacy KPM invoice/part-payment API over XML-RPC)
' and for the namespace KlarnaAPI, which the project only imports. Written from the project's callers
' (Handlers/Webshop/Payment/Klarna.vb); it holds only what they use. The server is the address in the
' appSettings key "Klarna.BaseUrl" (live and beta alike).
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Xml.Linq

Namespace KlarnaAPI
    ''' <summary>The project only imports this namespace.</summary>
    Public NotInheritable Class _Marker
    End Class
End Namespace

Namespace Klarna.Core
    Public Class KlarnaConfig
        Public Property EID As String
        Public Property Secret As String
        Public Property Country As API.Country
        Public Property Language As API.Language
        Public Property Currency As API.Currency
        Public Property Encoding As API.Encoding
        ''' <summary>
        ''' Mode is stored, but nothing in this stub reads it. Every call goes to the Klarna.BaseUrl
        ''' address, unlike the Klarna library, which picks the live or beta server from this value.
        ''' </summary>
        Public Property Mode As API.KlarnaServer
        ''' <summary>
        ''' PCStorage is stored, but nothing in this stub reads it. Plans are always read from and
        ''' written to an XML file at PCURI, unlike the Klarna library, where this value chooses the
        ''' storage kind.
        ''' </summary>
        Public Property PCStorage As String
        Public Property PCURI As String
    End Class

    ''' <summary>One call session against KPM. Enum values are the numbers KPM uses on the wire.</summary>
    Public Class API
        Public Enum Country
            Denmark = 59
            Finland = 73
            Norway = 164
            Sweden = 209
        End Enum
        Public Enum Language
            Danish = 27
            Finnish = 37
            Norwegian = 97
            Swedish = 138
        End Enum
        Public Enum Currency
            SEK = 0
            NOK = 1
            EUR = 2
            DKK = 3
        End Enum
        Public Enum Encoding
            pno = 2
            pno_no = 3
            fin = 4
            dk = 5
        End Enum
        Public Enum KlarnaServer
            Live = 0
            Beta = 1
        End Enum
        Public Enum CalculateOn
            CheckoutPage = 0
            ProductPage = 1
        End Enum
        Public Enum GetAddressFlag
            GA_ALL = 1
            GA_LAST = 2
            GA_GIVEN = 5
        End Enum
        Public Enum Flag
            NO_FLAG = 0
        End Enum
        Public Enum OrderStatus
            OK = 1
            PENDING = 2
            DENIED = 3
        End Enum

        Private _cfg As KlarnaConfig
        Private ReadOnly _goods As New List(Of Object)
        Private _ship, _bill As Dictionary(Of String, Object)

        Public Property ClientIP As String = ""
        Public Property SessionID As Structs.SessionID
        Public Property OrderID1 As String = ""

        Public Sub Config(cfg As KlarnaConfig)
            _cfg = cfg
        End Sub

        Public Sub AddArticle(qty As Integer, artNo As String, title As String, price As Double, vat As Double, discount As Double, flags As Integer)
            _goods.Add(New Dictionary(Of String, Object) From {
                {"goods", New Dictionary(Of String, Object) From {
                    {"artno", If(artNo, "")}, {"title", If(title, "")}, {"price", Cents(price)},
                    {"vat", CDbl(vat)}, {"discount", CDbl(discount)}, {"flags", flags}}},
                {"qty", qty}})
        End Sub

        Public Sub SetAddresses(ship As ShippingAddress, bill As BillingAddress)
            _ship = ship.ToStruct()
            _bill = bill.ToStruct()
        End Sub

        Public Function GetAddresses(pno As String, enc As Encoding, flag As GetAddressFlag) As List(Of Address)
            Dim result As New List(Of Address)
            For Each a As Object() In CType(Rpc("get_addresses", pno, Eid, Digest(_cfg.EID, pno, _cfg.Secret), CInt(enc), CInt(flag), ClientIP), Object())
                If a.Length = 5 Then
                    result.Add(New Address With {.IsCompany = True, .Company = a(0), .Street = a(1), .ZipCode = a(2), .City = a(3)})
                Else
                    result.Add(New Address With {.Firstname = a(0), .Lastname = a(1), .Street = a(2), .ZipCode = a(3), .City = a(4)})
                End If
            Next
            Return result
        End Function

        ''' <summary>Plans from the PCURI file; fetched from KPM and stored there when the file is missing. 999 = all types.</summary>
        Public Function GetPClasses(type As Integer) As List(Of PClass)
            Dim all As List(Of PClass)
            If Not String.IsNullOrEmpty(_cfg.PCURI) AndAlso File.Exists(_cfg.PCURI) Then
                all = XDocument.Load(_cfg.PCURI).Root.Elements("pclass").Select(Function(e) PClass.FromXml(e)).ToList()
            Else
                all = New List(Of PClass)
                For Each p As Object() In CType(Rpc("get_pclasses", Eid, CInt(_cfg.Currency), Digest(_cfg.EID, CInt(_cfg.Currency), _cfg.Secret), CInt(_cfg.Country), CInt(_cfg.Language)), Object())
                    all.Add(New PClass With {
                        .PClassID = CInt(p(0)), .Description = p(1), .Months = CInt(p(2)), .StartFee = CDbl(p(3)) / 100,
                        .InvoiceFee = CDbl(p(4)) / 100, .InterestRate = CDbl(p(5)) / 100, .MinAmountForPClass = CDbl(p(6)) / 100,
                        .Country = CInt(p(7)), .Type = CInt(p(8)),
                        .ExpireDate = If(CStr(p(9)) = "-", Date.MaxValue, Date.ParseExact(CStr(p(9)), "yyyy-MM-dd", CultureInfo.InvariantCulture))})
                Next
                If Not String.IsNullOrEmpty(_cfg.PCURI) Then
                    Call New XDocument(New XElement("pclasses", all.Select(Function(p) p.ToXml()))).Save(_cfg.PCURI)
                End If
            End If
            Return If(type = 999, all, all.FindAll(Function(p) p.Type = type))
        End Function

        ''' <summary>The valid plan with the lowest monthly cost for the amount, or Nothing.</summary>
        Public Function GetCheapestPClass(amount As Double, page As CalculateOn) As PClass
            Dim calc As New Calc, best As PClass = Nothing, bestCost As Double = 0
            For Each p In GetPClasses(999)
                If p.ExpireDate < Date.Now OrElse p.MinAmountForPClass > amount OrElse p.Months <= 0 Then Continue For
                If p.Type = PClass.PClassType.DELAY OrElse p.Type = PClass.PClassType.SPECIAL Then Continue For
                Dim cost = calc.CalcMonthlyCost(amount, p, page)
                If best Is Nothing OrElse cost < bestCost Then best = p : bestCost = cost
            Next
            Return best
        End Function

        ''' <summary>Returns {reservation number, status number}; a refusal or error comes back as an exception.</summary>
        Public Function ReserveAmount(pno As String, gender As Object, amount As Double, flags As Flag, pclass As Integer, enc As Encoding) As String()
            Dim minor = Cents(amount)
            Dim sid As New Dictionary(Of String, Object)
            If SessionID IsNot Nothing AndAlso Not String.IsNullOrEmpty(SessionID.DeviceID1) Then sid("dev_id_1") = SessionID.DeviceID1
            Dim empty = Function() New Dictionary(Of String, Object)
            Dim r = CType(Rpc("reserve_amount", pno, If(gender Is Nothing, 0, CInt(gender)), minor, "", "", If(OrderID1, ""), "",
                              If(_ship, empty()), If(_bill, empty()), ClientIP, CInt(flags), CInt(_cfg.Currency), CInt(_cfg.Country), CInt(_cfg.Language),
                              Eid, Digest(_cfg.EID, pno, minor, _cfg.Secret), CInt(enc), pclass, _goods, "",
                              empty(), empty(), empty(), empty(), sid, empty()), Object())
            Return {CStr(r(0)), CStr(r(1))}
        End Function

        Private ReadOnly Property Eid As Integer
            Get
                Return CInt(Val(_cfg.EID))
            End Get
        End Property

        Private Shared Function Cents(v As Double) As Integer
            Return CInt(Math.Round(v * 100))
        End Function

        Private Shared Function Digest(ParamArray parts() As Object) As String
            Dim text = String.Join(":", parts.Select(Function(p) Convert.ToString(p, CultureInfo.InvariantCulture)))
            Using sha = SHA512.Create()
                Return Convert.ToBase64String(sha.ComputeHash(System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(text)))
            End Using
        End Function

        ' XML-RPC: every KPM call starts with the protocol version and the client's name.
        Private Function Rpc(method As String, ParamArray args() As Object) As Object
            If _cfg Is Nothing Then Throw New InvalidOperationException("Klarna API is not configured")
            Dim url = ConfigurationManager.AppSettings("Klarna.BaseUrl")
            If String.IsNullOrEmpty(url) Then Throw New ConfigurationErrorsException("appSettings key Klarna.BaseUrl is not set")
            Dim call1 As New XElement("methodCall", New XElement("methodName", method),
                New XElement("params", New Object() {"4.1", "vb:api:1.0"}.Concat(args).Select(Function(a) New XElement("param", ToValue(a)))))
            Dim body As String
            Using wc As New WebClient With {.Encoding = System.Text.Encoding.UTF8}
                wc.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
                body = wc.UploadString(url, "POST", "<?xml version=""1.0"" encoding=""UTF-8""?>" & call1.ToString(SaveOptions.DisableFormatting))
            End Using
            Dim resp = XDocument.Parse(body).Root
            Dim fault = resp.Element("fault")
            If fault IsNot Nothing Then
                Dim f = CType(FromValue(fault.Element("value")), Dictionary(Of String, Object))
                Throw New Exception(CStr(f("faultString")) & " (#" & CStr(f("faultCode")) & ")")
            End If
            Return FromValue(resp.Element("params").Element("param").Element("value"))
        End Function

        Private Shared Function ToValue(v As Object) As XElement
            Dim inner As XElement
            If TypeOf v Is Integer OrElse TypeOf v Is Long Then
                inner = New XElement("int", v)
            ElseIf TypeOf v Is Double Then
                inner = New XElement("double", CDbl(v).ToString("R", CultureInfo.InvariantCulture))
            ElseIf TypeOf v Is Boolean Then
                inner = New XElement("boolean", If(CBool(v), 1, 0))
            ElseIf TypeOf v Is Dictionary(Of String, Object) Then
                inner = New XElement("struct", CType(v, Dictionary(Of String, Object)).Select(Function(kv) New XElement("member", New XElement("name", kv.Key), ToValue(kv.Value))))
            ElseIf TypeOf v Is IEnumerable(Of Object) Then
                inner = New XElement("array", New XElement("data", CType(v, IEnumerable(Of Object)).Select(Function(x) ToValue(x))))
            Else
                inner = New XElement("string", If(v Is Nothing, "", v.ToString()))
            End If
            Return New XElement("value", inner)
        End Function

        Private Shared Function FromValue(v As XElement) As Object
            Dim t = v.Elements().FirstOrDefault()
            If t Is Nothing Then Return v.Value
            Select Case t.Name.LocalName
                Case "int", "i4" : Return CInt(t.Value)
                Case "double" : Return Double.Parse(t.Value, CultureInfo.InvariantCulture)
                Case "boolean" : Return t.Value = "1"
                Case "array" : Return t.Element("data").Elements("value").Select(Function(x) FromValue(x)).ToArray()
                Case "struct" : Return t.Elements("member").ToDictionary(Function(m) m.Element("name").Value, Function(m) FromValue(m.Element("value")))
                Case Else : Return t.Value
            End Select
        End Function
    End Class

    Public Class Calc
        ''' <summary>Annuity per month for the plan; the amount itself when no plan applies.</summary>
        Public Function CalcMonthlyCost(amount As Double, pclass As PClass, page As API.CalculateOn) As Double
            If pclass Is Nothing OrElse pclass.Months <= 0 Then Return amount
            Dim checkout = page = API.CalculateOn.CheckoutPage
            Dim sum = amount + If(checkout, pclass.StartFee, 0)
            Dim r = pclass.InterestRate / 100 / 12
            Dim pay = If(r = 0, sum / pclass.Months, sum * r / (1 - Math.Pow(1 + r, -pclass.Months))) + If(checkout, pclass.InvoiceFee, 0)
            If pclass.Type = PClass.PClassType.ACCOUNT Then
                Dim lowest = If(pclass.Country = API.Country.Sweden, 50, If(pclass.Country = API.Country.Norway, 95, If(pclass.Country = API.Country.Finland, 8.95, 89)))
                pay = Math.Max(pay, lowest)
            End If
            Return If(pclass.Country = API.Country.Finland, Math.Round(pay, 2), Math.Ceiling(pay))
        End Function
    End Class

    Public Class PClass
        Public Enum PClassType
            CAMPAIGN = 0
            ACCOUNT = 1
            SPECIAL = 2
            FIXED = 3
            DELAY = 4
            MOBILE = 5
        End Enum
        Public Property PClassID As Integer
        Public Property Description As String
        Public Property Months As Integer
        Public Property StartFee As Double
        Public Property InvoiceFee As Double
        Public Property InterestRate As Double
        Public Property MinAmountForPClass As Double
        Public Property Country As API.Country
        Public Property Type As PClassType
        Public Property ExpireDate As Date

        Friend Function ToXml() As XElement
            Return New XElement("pclass", New XAttribute("id", PClassID), New XAttribute("description", Description),
                New XAttribute("months", Months), New XAttribute("startfee", StartFee), New XAttribute("invoicefee", InvoiceFee),
                New XAttribute("interestrate", InterestRate), New XAttribute("minamount", MinAmountForPClass),
                New XAttribute("country", CInt(Country)), New XAttribute("type", CInt(Type)), New XAttribute("expire", ExpireDate))
        End Function

        Friend Shared Function FromXml(e As XElement) As PClass
            Return New PClass With {.PClassID = CInt(e.@id), .Description = e.@description, .Months = CInt(e.@months),
                .StartFee = CDbl(e.Attribute("startfee")), .InvoiceFee = CDbl(e.Attribute("invoicefee")),
                .InterestRate = CDbl(e.Attribute("interestrate")), .MinAmountForPClass = CDbl(e.Attribute("minamount")),
                .Country = CInt(e.@country), .Type = CInt(e.@type), .ExpireDate = CDate(e.Attribute("expire"))}
        End Function
    End Class

    Public Class Address
        Public Property IsCompany As Boolean
        Public Property Firstname As String = ""
        Public Property Lastname As String = ""
        Public Property Company As String = ""
        Public Property Street As String = ""
        Public Property ZipCode As String = ""
        Public Property City As String = ""
    End Class

    Public MustInherit Class KlarnaAddressBase
        Private ReadOnly _s As Dictionary(Of String, Object)
        Protected Sub New(email As String, telno As String, cellno As String, fname As String, lname As String, careof As String, street As String,
                          zip As String, city As String, country As API.Country, houseNo As String, houseExt As String, company As String)
            _s = New Dictionary(Of String, Object) From {
                {"email", email}, {"telno", telno}, {"cellno", cellno}, {"fname", fname}, {"lname", lname}, {"company", company},
                {"careof", careof}, {"street", street}, {"zip", zip}, {"city", city}, {"country", CInt(country)},
                {"house_number", houseNo}, {"house_extension", houseExt}}
        End Sub
        Friend Function ToStruct() As Dictionary(Of String, Object)
            Return _s.ToDictionary(Function(kv) kv.Key, Function(kv) If(kv.Value, CObj("")))
        End Function
    End Class

    Public Class ShippingAddress
        Inherits KlarnaAddressBase
        Public Sub New(email As String, telno As String, cellno As String, fname As String, lname As String, careof As String, street As String,
                       zip As String, city As String, country As API.Country, houseNo As String, houseExt As String, company As String)
            MyBase.New(email, telno, cellno, fname, lname, careof, street, zip, city, country, houseNo, houseExt, company)
        End Sub
    End Class

    Public Class BillingAddress
        Inherits KlarnaAddressBase
        Public Sub New(email As String, telno As String, cellno As String, fname As String, lname As String, careof As String, street As String,
                       zip As String, city As String, country As API.Country, houseNo As String, houseExt As String, company As String)
            MyBase.New(email, telno, cellno, fname, lname, careof, street, zip, city, country, houseNo, houseExt, company)
        End Sub
    End Class
End Namespace

Namespace Klarna.Core.Checkout
    ''' <summary>Device-fingerprint session; its id goes to KPM as dev_id_1.</summary>
    Public Class ThreatMetrix
        Public ReadOnly Property SessionID As String
        Public Sub New(eid As String)
            SessionID = Guid.NewGuid().ToString("N")
        End Sub
    End Class
End Namespace

Namespace Klarna.Core.Structs
    Public Class SessionID
        Public Property DeviceID1 As String
    End Class
End Namespace
