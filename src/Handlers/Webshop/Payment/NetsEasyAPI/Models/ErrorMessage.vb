' Error body from the API, with snake_case keys for the code, the list of messages and a
' correlation id; it inherits Model, so it can be written back out as JSON.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
Public Class ErrorMessage
    Inherits Model

    <JsonProperty("error_code")>
    Public Property ErrorCode As String
    <JsonProperty("error_messages")>
    Public Property ErrorMessages As String()
    <JsonProperty("correlation_id")>
    Public Property CorrelationId As String
End Class
End Namespace
