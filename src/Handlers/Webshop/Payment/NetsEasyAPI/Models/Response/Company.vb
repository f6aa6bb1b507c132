Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
Imports System
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
    ''' <summary>
    ''' Company customer data as returned by the provider. Lengths in the summaries are the
    ''' provider's limits and are not checked here.
    ''' </summary>
    Public Class Company
        ''' <summary>
        ''' Your name reference for this customer.\r\n
        ''' `string (1 - 30)`
        ''' </summary>
        <JsonProperty("merchantReference")>
        Public Property MerchantReference As String
        ''' <summary>
        ''' Company name.\r\n
        ''' `string (1 - 100)`
        ''' </summary>
        <JsonProperty("name")>
        Public Property Name As String
        ''' <summary>
        ''' Company Orgnization number.\r\n
        ''' `string (1 - 30)`
        ''' </summary>
        <JsonProperty("registrationNumber")>
        Public Property RegistrationNumber As String
        ''' <summary>
        ''' Has no documented length. It is Nothing when the JSON omits it.
        ''' </summary>
        <JsonProperty("contactDetails")>
        Public Property ContactDetails As ContactDetails
    End Class
End Namespace
