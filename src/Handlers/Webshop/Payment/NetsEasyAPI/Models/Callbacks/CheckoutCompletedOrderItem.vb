' Maps one order line of a checkout-completed callback. Its fields match the charge-created order
' line one for one, except for the type of the quantity.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class CheckoutCompletedOrderItem
        <JsonProperty("grossTotalAmount")> Public Property GrossTotalAmount As Integer
        <JsonProperty("name")> Public Property Name As String
        <JsonProperty("netTotalAmount")> Public Property NetTotalAmount As Integer
        ''' <summary>
        ''' This is a Decimal, so a fractional quantity such as 1.5 is read without loss; the price
        ''' and tax fields stay Integer.
        ''' </summary>
        <JsonProperty("quantity")> Public Property Quantity As Decimal
        <JsonProperty("reference")> Public Property Reference As String
        <JsonProperty("taxRate")> Public Property TaxRate As Integer
        <JsonProperty("taxAmount")> Public Property TaxAmount As Integer
        <JsonProperty("unit")> Public Property Unit As String
        <JsonProperty("unitPrice")> Public Property UnitPrice As Integer
    End Class
End Namespace
