' Shapes for reading a get-payment reply. GetPaymentResponse adds the payment object to the
' APIResponse base, and NetsEasyPayment gathers the checkout address, consumer, order and payment
' details, refunds, summary and subscription. None of these classes inherits Model, so they lack
' ConvertToJson and are filled by deserialization.
Imports Newtonsoft.Json
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Transport

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
Public Class GetPaymentResponse
    Inherits APIResponse

    <JsonProperty("payment")>
    Public Property Payment() As NetsEasyPayment
End Class
Public Class NetsEasyPayment
    <JsonProperty("checkout")>
    Public Property Checkout() As Checkout
    <JsonProperty("consumer")>
    Public Property Consumer() As Consumer
    ''' <summary>
    ''' Newtonsoft parses the ISO timestamp into a Date; if the key is absent, the property keeps
    ''' Date's default value.
    ''' </summary>
    <JsonProperty("created")>
    Public Property Created() As Date
    <JsonProperty("orderDetails")>
    Public Property OrderDetails() As OrderDetails
    <JsonProperty("paymentDetails")>
    Public Property PaymentDetails() As PaymentDetails
    <JsonProperty("paymentId")>
    Public Property PaymentId() As String
    <JsonProperty("refunds")>
    Public Property Refunds() As Refunds
    <JsonProperty("summary")>
    Public Property Summary() As Summary
    <JsonProperty("subscription")>
    Public Property Subscription() As Subscription
End Class
#Region "GetPayment Response Models"
Public Class Checkout
    <JsonProperty("url")>
    Public Property Url() As String
End Class
''' <summary>
''' Country is a plain string here, unlike the Country class in Models, which has a countryCode key.
''' </summary>
Public Class ShippingAddress
    <JsonProperty("addressLine1")>
    Public Property AddressLine1() As String
    <JsonProperty("addressLine2")>
    Public Property AddressLine2() As String
    <JsonProperty("receiverLine")>
    Public Property ReceiverLine() As String
    <JsonProperty("postalCode")>
    Public Property PostalCode() As String
    <JsonProperty("city")>
    Public Property City() As String
    <JsonProperty("country")>
    Public Property Country() As String
End Class
''' <summary>
''' Separate from Models.PhoneNumber; inside this namespace, PhoneNumber names this class, so
''' ContactDetails binds to it.
''' </summary>
Public Class PhoneNumber
    <JsonProperty("prefix")>
    Public Property Prefix() As String
    <JsonProperty("number")>
    Public Property [Number]() As String
End Class
Public Class ContactDetails
    <JsonProperty("firstName")>
    Public Property FirstName() As String
    <JsonProperty("lastName")>
    Public Property LastName() As String
    <JsonProperty("email")>
    Public Property Email() As String
    <JsonProperty("phoneNumber")>
    Public Property PhoneNumber() As PhoneNumber
End Class

#End Region

End Namespace
