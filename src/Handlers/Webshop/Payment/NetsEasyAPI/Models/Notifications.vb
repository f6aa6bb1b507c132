' Wraps the list of webhooks sent under the webHooks key.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models

Public Class Notifications
    <JsonProperty("webHooks")>
    Public Property WebHooks() As List(Of WebHook)
End Class

End Namespace
