' Response model whose only field is the subscription id, from JSON "id".
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
    Public Class Subscription
        <JsonProperty("id")>
        Public Property Id As String
    End Class
End Namespace
