' Maps one order line of a charge-created callback: its name, reference, unit and quantity, and
' its price, tax and total fields as whole numbers.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class ChargeCreatedOrderItem
        <JsonProperty("grossTotalAmount")> Public Property GrossTotalAmount As Integer
        <JsonProperty("name")> Public Property Name As String
        <JsonProperty("netTotalAmount")> Public Property NetTotalAmount As Integer
        ''' <summary>
        ''' This is an Integer here, while the checkout-completed order line declares Quantity as
        ''' Decimal.
        ''' </summary>
        <JsonProperty("quantity")> Public Property Quantity As Integer
        <JsonProperty("reference")> Public Property Reference As String
        <JsonProperty("taxRate")> Public Property TaxRate As Integer
        <JsonProperty("taxAmount")> Public Property TaxAmount As Integer
        <JsonProperty("unit")> Public Property Unit As String
        <JsonProperty("unitPrice")> Public Property UnitPrice As Integer
    End Class
End Namespace
