Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models
    ''' <summary>
    ''' An order as order management reports it.
    ''' </summary>
    Public Class OrderData
        Inherits Model
        ''' <summary>
        ''' Filled from order management's reply. Any field missing from the JSON stays Nothing.
        ''' Fraudstatus receives fraud_status.
        ''' </summary>
        <JsonProperty("status")> Public Property Status As String
        <JsonProperty("fraud_status")> Public Property Fraudstatus As String
        <JsonProperty("merchant_reference1")> Public Property MerchantReference1 As String
        ''' <summary>
        ''' The billing address is read as a nested object. It is Nothing when the reply has none.
        ''' </summary>
        <JsonProperty("billing_address")> Public Property BillingAddress As Address
    End Class
End Namespace
