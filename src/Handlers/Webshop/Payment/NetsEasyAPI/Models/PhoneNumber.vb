' Phone number split into a prefix and a number, both kept as strings.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
Public Class PhoneNumber
    <JsonProperty("prefix")>
    Public Property Prefix() As String
    <JsonProperty("number")>
    Public Property [Number]() As String
End Class
End Namespace
