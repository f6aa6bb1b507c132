Imports System.Net

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Transport
    Public Interface IConnector
        ''' <summary>
        ''' A request to the base address plus url, carrying the secret key.
        ''' </summary>
        Function CreateRequest(url As String, method As HttpMethod, payload As String) As HttpWebRequest
        ''' <summary>
        ''' Writes the payload (none when empty) and reads the reply; a non-2xx reply is returned, not thrown.
        ''' </summary>
        Function Send(request As HttpWebRequest, payload As String) As ConnectorResponse
    End Interface
End Namespace
