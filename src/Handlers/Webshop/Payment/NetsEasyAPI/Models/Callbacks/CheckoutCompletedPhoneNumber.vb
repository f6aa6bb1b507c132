' Maps a phone number split into its prefix and the rest of the number, both kept as strings.
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Callbacks
    Public Class CheckoutCompletedPhoneNumber
        <JsonProperty("prefix")> Public Property Prefix As String
        <JsonProperty("number")> Public Property Number As String
    End Class
End Namespace
