' Maps the "data" payload of a charge-created callback, which ties a charge id and a payment id to
' the charged order lines and the total amount.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class ChargeCreatedEventData
        <JsonProperty("chargeId")> Public Property ChargeId As String
        ''' <summary>
        ''' This stays Nothing if the callback has no "orderItems" key, so check it before looping
        ''' over it.
        ''' </summary>
        <JsonProperty("orderItems")> Public Property OrderItems As ChargeCreatedOrderItem()
        <JsonProperty("paymentMethod")> Public Property PaymentMethod As String
        <JsonProperty("paymentType")> Public Property PaymentType As String
        <JsonProperty("amount")> Public Property Amount As ChargeCreatedAmount
        <JsonProperty("paymentId")> Public Property PaymentId As String
    End Class
End Namespace
