' Groups the display options and text options that make up the "appearance" object of the checkout
' settings.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
    Public Class CheckoutAppearance
        <JsonProperty("displayOptions")> Public Property DisplayOptions As PaymentDisplayOptions
        <JsonProperty("textOptions")> Public Property TextOptions As PaymentTextOptions
    End Class
End Namespace
