' Reply to a create-payment call, adding the new payment id and the hosted payment page URL to the
' APIResponse base.
Imports Newtonsoft.Json
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Transport

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
Public Class CreatePaymentResponse
    Inherits APIResponse

    <JsonProperty("paymentId")>
    Public Property PaymentId() As String
    <JsonProperty("hostedPaymentPageUrl")>
    Public Property HostedPaymentPageUrl() As String
End Class
End Namespace
