' Maps checkout settings to JSON: the URLs, the appearance, the consumer and consumer-type data
' and the shipping countries, each under the key named in its attribute.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
    Public Class CheckoutData
        ''' <summary>
        ''' The Boolean flags in this class can never be Nothing, so a missing key reads as False
        ''' after deserializing.
        ''' </summary>
        <JsonProperty("charge")> Public Property Charge As Boolean
        <JsonProperty("publicDevice")> Public Property PublicDevice As Boolean
        <JsonProperty("integrationType")> Public Property IntegrationType As String
        <JsonProperty("url")> Public Property Url As String
        <JsonProperty("returnUrl")> Public Property ReturnUrl As String
        <JsonProperty("termsUrl")> Public Property TermsUrl As String
        <JsonProperty("appearance")> Public Property Appearance As CheckoutAppearance
        <JsonProperty("merchantHandlesConsumerData")> Public Property MerchantHandlesConsumerData As Boolean
        <JsonProperty("consumer")> Public Property Consumer As ConsumerData
        ''' <summary>
        ''' The property and its type share the name ConsumerType; the As clause refers to the type.
        ''' </summary>
        <JsonProperty("consumerType")> Public Property ConsumerType As ConsumerType
        <JsonProperty("merchantHandlesShippingCost")> Public Property MerchantHandlesShippingCost As Boolean
        <JsonProperty("shipping")> Public Property Shipping As ShippingCountries
    End Class
End Namespace
