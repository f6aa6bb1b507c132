Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models.Callbacks
    ''' <summary>
    ''' Klarna's shipping option update call; it carries one selected option.
    ''' </summary>
    Public Class ShippingOptionUpdate
        Inherits Model
        <JsonProperty("order_amount")> Public Property OrderAmount As Long
        <JsonProperty("purchase_currency")> Public Property PurchaseCurrency As String
        <JsonProperty("order_lines")> Public Property OrderLines As List(Of OrderLine)
        <JsonProperty("selected_shipping_option")> Public Property SelectedShippingOptions As ShippingOption
    End Class
End Namespace
