' Maps a company by its name, with a contact person nested under the "contact" key.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
    Public Class Company
        <JsonProperty("name")> Public Property Name As String
        <JsonProperty("contact")> Public Property Contact As Person
    End Class
End Namespace
