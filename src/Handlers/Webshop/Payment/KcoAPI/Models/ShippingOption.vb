Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models
    ''' <summary>
    ''' Price, TaxAmount, TaxRate and Preselected are value types, so they are always serialized. A
    ''' 0 price or a False Preselected is sent, not left out.
    ''' </summary>
    Public Class ShippingOption
        Inherits Model
        ''' <summary>
        ''' The property has its own name but maps to the JSON key id.
        ''' </summary>
        <JsonProperty("id")> Public Property ShippingId As String
        <JsonProperty("name")> Public Property Name As String
        <JsonProperty("description")> Public Property Description As String
        <JsonProperty("price")> Public Property Price As Long
        <JsonProperty("tax_amount")> Public Property TaxAmount As Long
        <JsonProperty("tax_rate")> Public Property TaxRate As Integer
        <JsonProperty("preselected")> Public Property Preselected As Boolean
    End Class
End Namespace
