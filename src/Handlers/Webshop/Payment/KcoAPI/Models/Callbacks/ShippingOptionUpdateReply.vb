Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models.Callbacks
    ''' <summary>
    ''' The reply to a shipping option update: the order lines and totals after the change.
    ''' </summary>
    Public Class ShippingOptionUpdateReply
        Inherits Model
        <JsonProperty("purchase_currency")> Public Property PurchaseCurrency As String
        <JsonProperty("order_lines")> Public Property OrderLines As List(Of OrderLine)
        <JsonProperty("order_amount")> Public Property OrderAmount As Long
        <JsonProperty("order_tax_amount")> Public Property OrderTaxAmount As Long
    End Class
End Namespace
