Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models

    ''' <summary>
    ''' Represents a shipping info object.
    ''' </summary>

    Public Class ShippingAddress
        ''' <summary>
        ''' Customer's address line 1.
        ''' string (? - 300)
        ''' </summary>    
        <JsonProperty("addressLine1")>
        Public Property AddressLine1 As String

        ''' <summary>
        ''' Customer's address line 2.
        ''' string (? - 300)
        ''' </summary>           
        <JsonProperty("addressLine2")>
        Public Property AddressLine2 As String

        ''' <summary>
        ''' Customer's postal code.
        ''' string (? - 50)
        ''' </summary>          
        <JsonProperty("postalCode")>
        Public Property PostalCode As String

        ''' <summary>
        ''' Customer's city.
        ''' string (? - 50)
        ''' </summary>   
        <JsonProperty("city")>
        Public Property City As String

        ''' <summary>
        ''' Customer's country
        ''' string (? - 3)
        ''' </summary>  
        <JsonProperty("country")>
        Public Property Country As String

    End Class

End Namespace
