' Maps the shipping address inside the consumer of a checkout-completed callback, with every field
' held as a string.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class CheckoutCompletedShippingAddress
        <JsonProperty("addressLine1")> Public Property AddressLine1 As String
        ''' <summary>
        ''' Any line the callback leaves out stays Nothing, so optional lines need a null check.
        ''' </summary>
        <JsonProperty("addressLine2")> Public Property AddressLine2 As String
        <JsonProperty("city")> Public Property City As String
        <JsonProperty("country")> Public Property Country As String
        <JsonProperty("postcode")> Public Property Postcode As String
        <JsonProperty("receiverLine")> Public Property ReceiverLine As String
    End Class
End Namespace
