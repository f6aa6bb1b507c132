' Wraps the array of Country objects read from the JSON key "countries".
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models
    Public Class ShippingCountries
        <JsonProperty("countries")>
        Public Property Countries As Country()
    End Class
End Namespace
