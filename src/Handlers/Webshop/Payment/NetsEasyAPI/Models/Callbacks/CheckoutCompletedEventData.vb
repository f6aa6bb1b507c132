' Maps the "data" payload of a checkout-completed callback, linking the payment id to the order
' and to the consumer who placed it.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class CheckoutCompletedEventData
        <JsonProperty("order")> Public Property Order As CheckoutCompletedOrder
        <JsonProperty("consumer")> Public Property Consumer As CheckoutCompletedConsumer
        <JsonProperty("paymentId")> Public Property PaymentId As String
    End Class
End Namespace
