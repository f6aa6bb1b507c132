' Maps the buyer details in a checkout-completed callback, with the phone number and shipping
' address held as nested objects.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class CheckoutCompletedConsumer
        <JsonProperty("firstName")> Public Property FirstName As String
        <JsonProperty("lastName")> Public Property LastName As String
        <JsonProperty("country")> Public Property Country As String
        <JsonProperty("email")> Public Property Email As String
        <JsonProperty("ip")> Public Property Ip As String
        ''' <summary>
        ''' A nested object stays Nothing when the callback leaves it out, so check it before
        ''' reading its fields.
        ''' </summary>
        <JsonProperty("phoneNumber")> Public Property PhoneNumber As CheckoutCompletedPhoneNumber
        <JsonProperty("shippingAddress")> Public Property ShippingAddress As CheckoutCompletedShippingAddress
    End Class
End Namespace
