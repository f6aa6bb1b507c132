' First and last name pair, used as ConsumerData's private person.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
Public Class Person
    <JsonProperty("firstName")>
    Public Property FirstName() As String
    <JsonProperty("lastName")>
    Public Property LastName() As String
End Class
End Namespace
