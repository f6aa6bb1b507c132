' Maps the default consumer type together with the list of supported types, both held as strings.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
    Public Class ConsumerType
        <JsonProperty("default")> Public Property DefaultConsumerType As String
        <JsonProperty("supportedTypes")> Public Property SupportedTypes As String()
    End Class
End Namespace
