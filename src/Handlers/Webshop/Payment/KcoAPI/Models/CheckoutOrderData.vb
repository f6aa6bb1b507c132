Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models
    ''' <summary>
    ''' A checkout order as sent and as read back; OrderId and HtmlSnippet come from Klarna.
    ''' </summary>
    Public Class CheckoutOrderData
        Inherits Model
        ''' <summary>
        ''' Left unset when sending a new order; CheckoutOrder.Create reads it from the reply and
        ''' uses it for later calls.
        ''' </summary>
        <JsonProperty("order_id")> Public Property OrderId As String
        <JsonProperty("purchase_country")> Public Property PurchaseCountry As String
        <JsonProperty("purchase_currency")> Public Property PurchaseCurrency As String
        <JsonProperty("locale")> Public Property Locale As String
        <JsonProperty("order_amount")> Public Property OrderAmount As Long
        <JsonProperty("order_tax_amount")> Public Property OrderTaxAmount As Long
        ''' <summary>
        ''' Shares the OrderLine type with the shipping option update callback and its reply, which
        ''' carry the lines as they stand after a change.
        ''' </summary>
        <JsonProperty("order_lines")> Public Property OrderLines As List(Of OrderLine)
        <JsonProperty("merchant_urls")> Public Property MerchantUrls As MerchantUrls
        <JsonProperty("merchant_reference1")> Public Property MerchantReference1 As String
        <JsonProperty("shipping_countries")> Public Property ShippingCountries As List(Of String)
        ''' <summary>
        ''' Offered shipping choices; a shipping option update callback carries back the single one
        ''' that was selected.
        ''' </summary>
        <JsonProperty("shipping_options")> Public Property ShippingOptions As List(Of ShippingOption)
        <JsonProperty("billing_address")> Public Property BillingAddress As Address
        <JsonProperty("shipping_address")> Public Property ShippingAddress As Address
        ''' <summary>
        ''' Comes from Klarna's reply rather than being sent, so it is read through Fetch after
        ''' Create.
        ''' </summary>
        <JsonProperty("html_snippet")> Public Property HtmlSnippet As String
    End Class
End Namespace
