' Top-level shape of a checkout-completed callback: the envelope fields plus the typed event data.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class CheckoutCompletedNotification
        <JsonProperty("id")> Public Property Id As String
        <JsonProperty("merchantId")> Public Property MerchantId As Integer
        <JsonProperty("timestamp")> Public Property Timestamp As String
        ''' <summary>
        ''' The JSON key is "event", which is a VB keyword, so the property has another name; only
        ''' the attribute string sets the wire name.
        ''' </summary>
        <JsonProperty("event")> Public Property EventName As String
        <JsonProperty("data")> Public Property EventData As CheckoutCompletedEventData
    End Class
End Namespace
