Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
    ''' <summary>
    ''' Private customer data as returned by the provider. Lengths in the summaries are not checked
    ''' here.
    ''' </summary>
    Public Class PrivatePerson
        ''' <summary>
        ''' Your name reference for this customer.\r\n
        ''' `string (1 - 30)`
        ''' </summary>
        <JsonProperty("merchantReference")>
        Public Property MerchantReference As String
        ''' <summary>
        ''' Date is a value type, so a missing dateOfBirth leaves Date.MinValue (1/1/0001) rather
        ''' than Nothing.
        ''' </summary>
        <JsonProperty("dateOfBirth")>
        Public Property DateOfBirth As Date
        ''' <summary>
        ''' First name of customer.\r\n
        ''' `string (1 - 100)`
        ''' </summary>
        <JsonProperty("firstName")>
        Public Property FirstName As String
        ''' <summary>
        ''' Last name of customer.\r\n
        ''' `string (1 - 100)`
        ''' </summary>
        <JsonProperty("lastName")>
        Public Property LastName As String
        ''' <summary>
        ''' E-mail address of customer.\r\n
        ''' `string (5 - 50)`
        ''' </summary>
        <JsonProperty("email")>
        Public Property Email As String
        ''' <summary>
        ''' Phone number of customer.\r\n
        ''' `object`
        ''' </summary>
        <JsonProperty("phoneNumber")>
        Public Property PhoneNumber As PhoneNumber
    End Class
End Namespace
