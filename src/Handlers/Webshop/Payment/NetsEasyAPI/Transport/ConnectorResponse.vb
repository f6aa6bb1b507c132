Imports System.Net
Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Transport
    ''' <summary>
    ''' A reply as the connector read it, whatever its status.
    ''' </summary>
    Public Class ConnectorResponse
        Public Property Status As HttpStatusCode
        Public Property ContentType As String
        Public Property Payload As String

        Public Function Data(Of T)() As T
            Return JsonConvert.DeserializeObject(Of T)(Payload)
        End Function

        ''' <summary>
        ''' An empty body gives an empty object, so the raw reply and status can always be kept.
        ''' </summary>
        Public Function APIResponseData(Of T As {APIResponse, New})() As T
            Dim result As T = If(Data(Of T)(), New T)
            result.RawResponse = Payload
            result.HTTPStatus = Status
            Return result
        End Function
    End Class
End Namespace
