Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
    ''' <summary>
    ''' Amount is an Integer, so an absent amount reads as 0. LastUpdated is kept as a string.
    ''' </summary>
    Public Class Refunds
        ''' <summary>
        ''' The refund amount.\r\n
        ''' `integer ≥ 0`
        ''' </summary>
        <JsonProperty("amount")>
        Public Property Amount As Integer
        ''' <summary>
        ''' Last update ISO8601 internet date and time.\r\n
        ''' `ISO8601 combined date and time (as string)`
        ''' </summary>
        <JsonProperty("lastUpdated")>
        Public Property LastUpdated As String
        <JsonProperty("refundId")>
        Public Property RefundId As String
        ''' <summary>
        ''' The state of the refund.\r\n
        ''' `string`
        ''' </summary>
        <JsonProperty("state")>
        Public Property State As String
    End Class
End Namespace
