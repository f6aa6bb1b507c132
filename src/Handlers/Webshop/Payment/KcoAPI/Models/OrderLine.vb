Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models
    ''' <summary>
    ''' Amounts in minor units, TaxRate in hundredths of a percent (2500 = 25 %).
    ''' </summary>
    Public Class OrderLine
        Inherits Model
        ''' <summary>
        ''' Strings that are Nothing are left out of the JSON. The numeric members are value types,
        ''' so they are always written, including 0.
        ''' </summary>
        <JsonProperty("type")> Public Property Type As String
        <JsonProperty("reference")> Public Property Reference As String
        <JsonProperty("name")> Public Property Name As String
        <JsonProperty("quantity")> Public Property Quantity As Long
        <JsonProperty("quantity_unit")> Public Property QuantityUnit As String
        ''' <summary>
        ''' For example, a price of 100.00 is sent as 10000.
        ''' </summary>
        <JsonProperty("unit_price")> Public Property UnitPrice As Long
        ''' <summary>
        ''' For example, 12 % is 1200.
        ''' </summary>
        <JsonProperty("tax_rate")> Public Property TaxRate As Integer
        ''' <summary>
        ''' The total is not checked against Quantity times UnitPrice. Whatever values the caller
        ''' sets are sent as they are.
        ''' </summary>
        <JsonProperty("total_amount")> Public Property TotalAmount As Long
        <JsonProperty("total_tax_amount")> Public Property TotalTaxAmount As Long
        <JsonProperty("product_url")> Public Property ProductUrl As String
        <JsonProperty("image_url")> Public Property ImageUrl As String
    End Class
End Namespace
