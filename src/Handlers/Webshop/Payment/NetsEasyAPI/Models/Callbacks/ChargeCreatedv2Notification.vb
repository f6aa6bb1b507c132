Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks

    ''' <summary>
    ''' Notification about creation of charge (Webhook v2)
    ''' </summary>
    Public Class ChargeCreatedv2Notification

        ''' <summary>
        ''' Idempotent event identifier.
        ''' </summary>
        <JsonProperty("id")>
        Public Property Id As String

        ''' <summary>
        ''' Timestamp of the event notification.
        ''' </summary>
        <JsonProperty("timestamp")>
        Public Property Timestamp As String

        ''' <summary>
        ''' Merchant Identifier
        ''' </summary>
        <JsonProperty("merchantNumber")>
        Public Property MerchantNumber As Integer

        ''' <summary>
        ''' Event type (payment.charge.created.v2).
        ''' </summary>
        <JsonProperty("event")>
        Public Property EventName As String

        ''' <summary>
        ''' Holds the actual payload
        ''' </summary>
        <JsonProperty("data")>
        Public Property EventData As ChargeCreatedEventData
    End Class

End Namespace
