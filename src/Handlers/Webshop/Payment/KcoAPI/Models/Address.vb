Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Models
    ''' <summary>
    ''' Serves as both BillingAddress and ShippingAddress of CheckoutOrderData; each JsonProperty
    ''' maps a PascalCase property to the snake_case key used on the wire.
    ''' </summary>
    Public Class Address
        Inherits Model
        <JsonProperty("given_name")> Public Property GivenName As String
        <JsonProperty("family_name")> Public Property FamilyName As String
        <JsonProperty("organization_name")> Public Property OrganizationName As String
        <JsonProperty("street_address")> Public Property StreetAddress As String
        ''' <summary>
        ''' Second street line, sent as street_address2 next to street_address.
        ''' </summary>
        <JsonProperty("street_address2")> Public Property StreetAddress2 As String
        <JsonProperty("postal_code")> Public Property PostalCode As String
        <JsonProperty("city")> Public Property City As String
        <JsonProperty("region")> Public Property Region As String
        <JsonProperty("country")> Public Property Country As String
        <JsonProperty("phone")> Public Property Phone As String
        <JsonProperty("email")> Public Property Email As String
    End Class
End Namespace
