Namespace Handlers.Webshop.Payment.KcoAPI.Transport
    Public Interface IConnector
        ''' <summary>
        ''' Sends a request to the base address plus path and returns the reply body. A non-2xx
        ''' reply throws WebException.
        ''' </summary>
        Function Send(method As String, path As String, payload As String) As String
    End Interface
End Namespace
