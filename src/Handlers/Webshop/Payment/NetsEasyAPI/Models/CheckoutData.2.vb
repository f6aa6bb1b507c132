' Data classes for the checkout part of a payment request: display and text options, consumer
' details and a country code. Each property is bound to its camel-case JSON key by an attribute.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models

#Region "Checkout Data Models"
Public Class PaymentDisplayOptions

    ''' <summary>
    ''' Both flags are plain Booleans, so False is their default value and is left out by serializer
    ''' settings that ignore defaults, such as those in Model.ConvertToJson.
    ''' </summary>
    <JsonProperty(PropertyName:="showMerchantName")>
    Public Property ShowMerchantName() As Boolean
    <JsonProperty("showOrderSummary")>
    Public Property ShowOrderSummary() As Boolean
End Class
Public Class PaymentTextOptions
    <JsonProperty("completePaymentButtonText")>
    Public Property CompletePaymentButtonText() As String
End Class
Public Class ConsumerData
    <JsonProperty("reference")>
    Public Property Reference() As String
    <JsonProperty("email")>
    Public Property Email() As String
    <JsonProperty("shippingAddress")>
    Public Property ShippingAddress() As ShippingAddress
    <JsonProperty("phoneNumber")>
    Public Property PhoneNumber() As PhoneNumber
    <JsonProperty("privatePerson")>
    Public Property PrivatePerson() As Person
    <JsonProperty("company")>
    Public Property Company() As Company
End Class
Public Class Country
    <JsonProperty("countryCode")>
    Public Property CountryCode() As String
End Class
#End Region
End Namespace
