' Order block of a create-payment request, holding the line items, an integer total amount, the
' currency and a reference; a zero Amount is dropped by Model.ConvertToJson.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
Public Class OrderData
    <JsonProperty("items")>
    Public Property Items() As List(Of OrderItem)
    <JsonProperty("amount")>
    Public Property Amount() As Integer
    <JsonProperty("currency")>
    Public Property Currency() As String
    <JsonProperty("reference")>
    Public Property Reference() As String
End Class
End Namespace
