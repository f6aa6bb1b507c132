' Stands in for Klarna's .NET REST SDK Klarna.Rest.Core (Klarna Payments part: credit sessions and
' orders). Written from the project's callers (Handlers/Webshop/Payment/KlarnaPayments.vb); it holds only
' what they use. The server is the address in the appSettings key "KlarnaPayments.BaseUrl" (Live and
' Playground alike); HTTP Basic auth with the merchant's username and password, JSON in snake_case.
Imports System.Configuration
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace Klarna.Rest.Core
    Public Class Klarna
        Public ReadOnly Property Payment As PaymentStore
        Public Sub New(username As String, password As String, environment As Common.KlarnaEnvironment, userAgent As String)
            Payment = New PaymentStore(username, password, userAgent)
        End Sub
    End Class

    Public Class PaymentStore
        Private ReadOnly _auth, _userAgent As String
        Private Shared ReadOnly Json As New JsonSerializerSettings With {
            .ContractResolver = New DefaultContractResolver With {.NamingStrategy = New SnakeCaseNamingStrategy()},
            .NullValueHandling = NullValueHandling.Ignore}

        Friend Sub New(username As String, password As String, userAgent As String)
            _auth = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(username & ":" & password))
            _userAgent = userAgent
        End Sub

        ''' <summary>GET payments/v1/sessions/{id}.</summary>
        Public Function GetCreditSession(sessionId As String) As Task(Of Model.PaymentCreditSession)
            Return Send(Of Model.PaymentCreditSession)(HttpMethod.Get, "payments/v1/sessions/" & Uri.EscapeDataString(sessionId), Nothing)
        End Function

        ''' <summary>POST payments/v1/sessions.</summary>
        Public Function CreateCreditSession(session As Model.PaymentCreditSession) As Task(Of Model.PaymentCreditSession)
            Return Send(Of Model.PaymentCreditSession)(HttpMethod.Post, "payments/v1/sessions", session)
        End Function

        ''' <summary>POST payments/v1/authorizations/{token}/order.</summary>
        Public Function CreateOrder(authorizationToken As String, order As Model.PaymentOrder) As Task(Of Model.PaymentOrderResponse)
            Return Send(Of Model.PaymentOrderResponse)(HttpMethod.Post, "payments/v1/authorizations/" & Uri.EscapeDataString(authorizationToken) & "/order", order)
        End Function

        Private Async Function Send(Of T)(method As HttpMethod, path As String, body As Object) As Task(Of T)
            Dim baseUrl = ConfigurationManager.AppSettings("KlarnaPayments.BaseUrl")
            If String.IsNullOrEmpty(baseUrl) Then Throw New ConfigurationErrorsException("appSettings key KlarnaPayments.BaseUrl is not set")
            Using client As New HttpClient(), req As New HttpRequestMessage(method, baseUrl.TrimEnd("/"c) & "/" & path)
                req.Headers.Authorization = New AuthenticationHeaderValue("Basic", _auth)
                If Not String.IsNullOrEmpty(_userAgent) Then req.Headers.TryAddWithoutValidation("User-Agent", _userAgent)
                If body IsNot Nothing Then req.Content = New StringContent(JsonConvert.SerializeObject(body, Json), System.Text.Encoding.UTF8, "application/json")
                Using resp = Await client.SendAsync(req).ConfigureAwait(False)
                    Dim text = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
                    ' A refused call throws HttpRequestException here, with the status code,
                    ' reason phrase and response body in its message, whereas the Klarna SDK
                    ' reports a refused call with its own ApiException.
                    If Not resp.IsSuccessStatusCode Then Throw New HttpRequestException("Klarna answered " & CInt(resp.StatusCode) & " " & resp.ReasonPhrase & ": " & text)
                    Return JsonConvert.DeserializeObject(Of T)(text, Json)
                End Using
            End Using
        End Function
    End Class
End Namespace

Namespace Klarna.Rest.Core.Common
    Public Enum KlarnaEnvironment
        Live
        Playground
    End Enum
End Namespace

Namespace Klarna.Rest.Core.Model
    Public Class PaymentOrder
        Public Property PurchaseCountry As String
        Public Property PurchaseCurrency As String
        Public Property Locale As String
        Public Property OrderAmount As Integer
        Public Property OrderTaxAmount As Integer
        Public Property OrderLines As List(Of OrderLine)
        Public Property ShippingAddress As PaymentAddressInfo
        Public Property BillingAddress As PaymentAddressInfo
        Public Property MerchantUrls As PaymentMerchantUrls
        Public Property MerchantReference1 As String
    End Class

    Public Class OrderLine
        Public Property Name As String
        Public Property Quantity As Integer
        Public Property TaxRate As Integer
        Public Property UnitPrice As Integer
        Public Property TotalAmount As Integer
        Public Property TotalTaxAmount As Integer
    End Class

    Public Class PaymentAddressInfo
        Public Property Email As String
        Public Property Phone As String
        Public Property GivenName As String
        Public Property FamilyName As String
        Public Property StreetAddress As String
        Public Property StreetAddress2 As String
        Public Property PostalCode As String
        Public Property City As String
        Public Property Country As String
        Public Property OrganizationName As String
    End Class

    Public Class PaymentMerchantUrls
        Public Property Confirmation As String
    End Class

    Public Class PaymentCreditSession
        Public Property SessionId As String
        Public Property ClientToken As String
        Public Property PurchaseCountry As String
        Public Property PurchaseCurrency As String
        Public Property Locale As String
        Public Property OrderAmount As Integer?
        Public Property OrderTaxAmount As Integer?
        Public Property OrderLines As List(Of OrderLine)
    End Class

    Public Class PaymentOrderResponse
        Public Property OrderId As String
        Public Property RedirectUrl As String
        Public Property FraudStatus As String
    End Class
End Namespace
