Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.OrderManagement
    ''' <summary>
    ''' Each instance is bound to one order id when it is built, so neither call takes an id.
    ''' </summary>
    Public Interface IOrder
        Function Fetch() As Models.OrderData
        Sub Acknowledge()
    End Interface

    ''' <summary>
    ''' An order in order management, /ordermanagement/v1/orders/{id}.
    ''' </summary>
    Friend Class Order
        Implements IOrder

        Private ReadOnly _Connector As Transport.IConnector
        Private ReadOnly _Path As String

        Friend Sub New(connector As Transport.IConnector, orderId As String)
            _Connector = connector
            ' The id is escaped, so it stays a single path segment. For example, "a/b" becomes
            ' "a%2Fb".
            _Path = "/ordermanagement/v1/orders/" & Uri.EscapeDataString(orderId)
        End Sub

        Public Function Fetch() As Models.OrderData Implements IOrder.Fetch
            ' A Nothing payload makes the connector send a GET with no body. The reply text is
            ' parsed straight into OrderData.
            Return JsonConvert.DeserializeObject(Of Models.OrderData)(_Connector.Send("GET", _Path, Nothing))
        End Function

        Public Sub Acknowledge() Implements IOrder.Acknowledge
            ' String.Empty still counts as a payload, so the POST carries a JSON content type and
            ' Content-Length 0. The reply body is discarded.
            _Connector.Send("POST", _Path & "/acknowledge", String.Empty)
        End Sub
    End Class
End Namespace
