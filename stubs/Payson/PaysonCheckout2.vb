' Stands in for Payson's .NET SDK PaysonIntegrationCO2 (Payson Checkout 2.0). Written from the project's
' callers (Handlers/Webshop/Payment/PaysonCheckout2.vb, Handlers/Webshop/Checkout.aspx.vb,
' CheckOutHandler_PaysonCheckout2Control.vb); it holds only what they use. The server is the address in
' the appSettings key "PaysonCheckout2.BaseUrl" (test and live alike); HTTP Basic auth agentId:apiKey,
' JSON in camelCase.
Imports System.Configuration
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Serialization
Imports PaysonIntegrationCO2.Models

Namespace PaysonIntegrationCO2
    Public Class ApiCaller
        Private ReadOnly _auth As String
        Private Shared ReadOnly Json As New JsonSerializerSettings With {
            .ContractResolver = New CamelCasePropertyNamesContractResolver(),
            .NullValueHandling = NullValueHandling.Ignore,
            .Converters = {New StringEnumConverter(New CamelCaseNamingStrategy())}}

        ''' <summary>
        ''' The isTest flag is not used in this stub, so every call goes to the configured address.
        ''' The Payson SDK uses this flag to choose between its test server and its live server.
        ''' </summary>
        Public Sub New(agentId As String, apiKey As String, isTest As Boolean)
            _auth = "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(agentId & ":" & apiKey))
        End Sub

        ''' <summary>POST checkouts; returns the new checkout's address (Location header).</summary>
        Public Function NewCheckout(c As Checkout) As String
            Dim location As String = Nothing
            Send("POST", BaseUrl() & "/checkouts", c, location)
            If String.IsNullOrEmpty(location) Then Throw New WebException("Payson gave no Location for the new checkout")
            Return New Uri(New Uri(BaseUrl() & "/"), location).ToString()
        End Function

        Public Function GetCheckout(id As Guid) As Checkout
            Return GetCheckout(BaseUrl() & "/checkouts/" & id.ToString())
        End Function

        Public Function GetCheckout(location As String) As Checkout
            Return JsonConvert.DeserializeObject(Of Checkout)(Send("GET", location, Nothing, Nothing), Json)
        End Function

        ''' <summary>PUT checkouts/{id} with the edited checkout.</summary>
        Public Sub SaveCheckout(c As Checkout)
            Send("PUT", BaseUrl() & "/checkouts/" & c.Id.ToString(), c, Nothing)
        End Sub

        Private Shared Function BaseUrl() As String
            Dim url = ConfigurationManager.AppSettings("PaysonCheckout2.BaseUrl")
            If String.IsNullOrEmpty(url) Then Throw New ConfigurationErrorsException("appSettings key PaysonCheckout2.BaseUrl is not set")
            Return url.TrimEnd("/"c)
        End Function

        Private Function Send(method As String, url As String, body As Object, ByRef location As String) As String
            Dim req = CType(WebRequest.Create(url), HttpWebRequest)
            req.Method = method
            req.Accept = "application/json"
            req.Headers(HttpRequestHeader.Authorization) = _auth
            req.AllowAutoRedirect = False
            If body IsNot Nothing Then
                req.ContentType = "application/json"
                Dim bytes = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(body, Json))
                Using s = req.GetRequestStream()
                    s.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Try
                Using resp = CType(req.GetResponse(), HttpWebResponse), r As New IO.StreamReader(resp.GetResponseStream())
                    location = resp.Headers(HttpResponseHeader.Location)
                    Return r.ReadToEnd()
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Using r As New IO.StreamReader(ex.Response.GetResponseStream())
                    Throw New WebException("Payson answered " & CInt(CType(ex.Response, HttpWebResponse).StatusCode) & ": " & r.ReadToEnd(), ex)
                End Using
            End Try
        End Function
    End Class
End Namespace

Namespace PaysonIntegrationCO2.Models
    Public Class Checkout
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Ignore)>
        Public Property Id As Guid
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Ignore)>
        Public Property Status As Enums.CheckoutStatus
        Public Property PurchaseId As Long?
        Public Property Snippet As String
        Public Property Merchant As Merchant
        Public Property Customer As Customer
        Public Property Order As Order
        Public Property Gui As Gui
    End Class

    Public Class Merchant
        Public Property CheckoutUri As Uri
        Public Property ConfirmationUri As Uri
        Public Property NotificationUri As Uri
        Public Property TermsUri As Uri
        Public Property Reference As String
        Public Property PartnerId As String
    End Class

    Public Class Customer
        Public Property Email As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property IdentityNumber As String
        Public Property Street As String
        Public Property PostalCode As String
        Public Property City As String
        Public Property CountryCode As String
        Public Property Phone As String
    End Class

    Public Class Order
        Public Property Currency As Enums.Currency
        Public Property Items As List(Of Item)
        Public Property TotalCreditedAmount As Decimal
    End Class

    Public Class Item
        Public Property Reference As String
        Public Property Name As String
        Public Property Quantity As Decimal
        Public Property TaxRate As Decimal
        Public Property UnitPrice As Decimal
        Public Property Type As Enums.ItemType
    End Class

    Public Class Gui
        Public Property Locale As String
        Public Property RequestPhone As Boolean
        Public Property PhoneOptional As Boolean
        Public Property ColorScheme As Enums.ColorScheme
    End Class
End Namespace

Namespace PaysonIntegrationCO2.Models.Enums
    Public Enum CheckoutStatus
        None = 0
        Created = 1
        FormsFilled = 2
        ReadyToPay = 3
        ProcessingPayment = 4
        ReadyToShip = 5
        Shipped = 6
        PaidToAccount = 7
        Canceled = 8
        Credited = 9
        Expired = 10
        Denied = 11
    End Enum

    Public Enum Currency
        SEK = 1
        EUR = 2
    End Enum

    Public Enum ItemType
        Physical
        Service
        Fee
        Discount
    End Enum

    Public Enum ColorScheme
        White = 0
        Blue = 1
        Gray = 2
        GrayTextLogos = 3
        BlueTextLogos = 4
        WhiteTextLogos = 5
    End Enum
End Namespace
