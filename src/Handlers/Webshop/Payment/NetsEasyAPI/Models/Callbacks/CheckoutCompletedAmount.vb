' Maps the order total of a checkout-completed callback as a whole-number amount plus a currency
' code.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class CheckoutCompletedAmount
        <JsonProperty("amount")> Public Property Amount As Integer
        <JsonProperty("currency")> Public Property Currency As String
    End Class
End Namespace
