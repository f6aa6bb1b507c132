' Maps the order section of a checkout-completed callback: the total amount, the merchant
' reference and the array of order lines.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class CheckoutCompletedOrder
        <JsonProperty("amount")> Public Property Amount As CheckoutCompletedAmount
        <JsonProperty("reference")> Public Property Reference As String
        <JsonProperty("orderItems")> Public Property OrderItems As CheckoutCompletedOrderItem()
    End Class
End Namespace
