Imports System.Net

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Transport
    ''' <summary>
    ''' Base of the parsed replies. RawResponse and HTTPStatus are filled from the reply that was read.
    ''' </summary>
    Public Class APIResponse
        Public Property Success As Boolean
        Public Property RawResponse As String
        Public Property HTTPStatus As HttpStatusCode
        Public Property Errors As Dictionary(Of String, List(Of String))
    End Class
End Namespace
