' Maps the JSON "amount" object of a charge callback: a whole-number amount with its currency
' code.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class ChargeCreatedAmount
        <JsonProperty("amount")> Public Property Amount As Integer
        <JsonProperty("currency")> Public Property Currency As String
    End Class
End Namespace
