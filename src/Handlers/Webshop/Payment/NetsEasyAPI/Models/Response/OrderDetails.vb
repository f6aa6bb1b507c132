Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
    ''' <summary>
    ''' Amount is a String although the summary says integer. A JSON number such as 10000 is read as
    ''' "10000".
    ''' </summary>
    Public Class OrderDetails
        ''' <summary>
        ''' Order amount including VAT.\r\n
        ''' `integer ≥ 0`\r\n
        ''' Currency: defined by DIBS Easy agreement
        ''' </summary>
        <JsonProperty("amount")>
        Public Property Amount As String
        ''' <summary>
        ''' Order currency.\r\n
        ''' `string(3)`\r\n
        ''' ISO 4217, e.g SEK
        ''' </summary>
        <JsonProperty("currency")>
        Public Property Currency As String
        ''' <summary>
        ''' Unique reference for this purchase.\r\n
        ''' `string(255)`
        ''' </summary>
        <JsonProperty("reference")>
        Public Property Reference As String
    End Class
End Namespace
