Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models
    ''' <summary>
    ''' Klarna replaces the literal {checkout.order.id} in these addresses with the order id.
    ''' </summary>
    Public Class MerchantUrls
        Inherits Model
        <JsonProperty("terms")> Public Property Terms As Uri
        <JsonProperty("checkout")> Public Property Checkout As Uri
        <JsonProperty("confirmation")> Public Property Confirmation As Uri
        <JsonProperty("push")> Public Property Push As Uri
        <JsonProperty("shipping_option_update")> Public Property ShippingOptionUpdate As Uri
    End Class
End Namespace
