' Request body for creating a payment. CreatePayment is the root, holding the order with its line
' items, the merchant number, the checkout, webhook notifications and payment methods with
' optional fees. Only CreatePayment inherits Model, so ConvertToJson is called on it, and its
' settings apply to the whole nested graph.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
Public Class CreatePayment
    Inherits Model

    <JsonProperty("order")>
    Public Property Order() As OrderData
    ''' <summary>
    ''' Left out of the JSON when it is 0, since default values are ignored.
    ''' </summary>
    <JsonProperty("merchantNumber")>
    Public Property MerchantNumber() As Integer
    <JsonProperty("checkout")>
    Public Property Checkout() As CheckoutData
    <JsonProperty("notifications")>
    Public Property Notifications() As Notifications
    <JsonProperty("paymentMethods")>
    Public Property PaymentMethods() As List(Of PaymentMethod)
End Class

''' <summary>
''' One order line; the class only holds values, so quantity, prices, tax and totals are sent
''' exactly as set, with no check that they agree.
''' </summary>
Public Class OrderItem
    <JsonProperty("reference")>
    Public Property Reference() As String
    <JsonProperty("name")>
    Public Property Name() As String
    <JsonProperty("quantity")>
    Public Property Quantity() As Integer
    <JsonProperty("unit")>
    Public Property Unit() As String
    <JsonProperty("unitPrice")>
    Public Property UnitPrice() As Integer
    ''' <summary>
    ''' A zero tax rate or tax amount is omitted from the output rather than sent as 0.
    ''' </summary>
    <JsonProperty("taxRate")>
    Public Property TaxRate() As Integer
    <JsonProperty("taxAmount")>
    Public Property TaxAmount() As Integer
    <JsonProperty("grossTotalAmount")>
    Public Property GrossTotalAmount() As Integer
    <JsonProperty("netTotalAmount")>
    Public Property NetTotalAmount() As Integer
End Class
''' <summary>
''' Has the same fields as OrderItem but is a separate class, used as the fee of a payment method.
''' </summary>
Public Class PaymentFee
    <JsonProperty("reference")>
    Public Property Reference() As String
    <JsonProperty("name")>
    Public Property Name() As String
    <JsonProperty("quantity")>
    Public Property Quantity() As Integer
    <JsonProperty("unit")>
    Public Property Unit() As String
    <JsonProperty("unitPrice")>
    Public Property UnitPrice() As Integer
    <JsonProperty("taxRate")>
    Public Property TaxRate() As Integer
    <JsonProperty("taxAmount")>
    Public Property TaxAmount() As Integer
    <JsonProperty("grossTotalAmount")>
    Public Property GrossTotalAmount() As Integer
    <JsonProperty("netTotalAmount")>
    Public Property NetTotalAmount() As Integer
End Class
Public Class PaymentMethod
    <JsonProperty("name")>
    Public Property Name() As String
    <JsonProperty("fee")>
    Public Property Fee() As PaymentFee
End Class

End Namespace
