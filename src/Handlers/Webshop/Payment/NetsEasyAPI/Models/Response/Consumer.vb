' Customer part of a response: a shipping address, company details and private-person details,
' each bound by Newtonsoft.Json to its JSON key and left Nothing when that key is absent.
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
    Public Class Consumer

        ''' <summary>
        ''' The Shipping  address.\r\n
        ''' `object`
        ''' </summary>
        <JsonProperty("shippingAddress")>
        Public Property ShippingAddress As ShippingAddress
        <JsonProperty("company")>
        Public Property Company As Company
        <JsonProperty("privatePerson")>
        Public Property PrivatePerson As PrivatePerson

    End Class
End Namespace
