Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
    ''' <summary>
    ''' All amounts are Integers that default to 0. An absent field cannot be told apart from a zero
    ''' amount.
    ''' </summary>
    Public Class Summary
        ''' <summary>
        ''' The cancelled amount\r\n
        ''' `integer ≥ 0`
        ''' </summary>
        <JsonProperty("cancelledAmount")>
        Public Property CancelledAmount As Integer
        ''' <summary>
        ''' The charged amount\r\n
        ''' `integer ≥ 0`
        ''' </summary>
        <JsonProperty("chargedAmount")>
        Public Property ChargedAmount As Integer
        ''' <summary>
        ''' The refunded amount\r\n
        ''' `integer ≥ 0`
        ''' </summary>
        <JsonProperty("refundedAmount")>
        Public Property RefundedAmount As Integer
        ''' <summary>
        ''' The reserved amount\r\n
        ''' `integer ≥ 0`
        ''' </summary>
        <JsonProperty("reservedAmount")>
        Public Property ReservedAmount As Integer
    End Class
End Namespace
