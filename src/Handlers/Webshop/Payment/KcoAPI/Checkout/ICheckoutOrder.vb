Imports Newtonsoft.Json

Namespace Handlers.Webshop.Payment.KcoAPI.Checkout
    ''' <summary>
    ''' The three operations act on one order id held by the implementation, so an order obtained
    ''' without an id needs Create to run before Fetch or Update.
    ''' </summary>
    Public Interface ICheckoutOrder
        Sub Create(data As Models.CheckoutOrderData)
        Function Fetch() As Models.CheckoutOrderData
        Function Update(data As Models.CheckoutOrderData) As Models.CheckoutOrderData
    End Interface

    ''' <summary>
    ''' A checkout order at /checkout/v3/orders/{id}. Create posts to /checkout/v3/orders and keeps
    ''' the order_id of the reply, so a following Fetch reads the new order.
    ''' </summary>
    Friend Class CheckoutOrder
        Implements ICheckoutOrder

        Private Const Path As String = "/checkout/v3/orders"
        Private ReadOnly _Connector As Transport.IConnector
        ''' <summary>
        ''' Nothing when the order comes from Client.NewCheckoutOrder() with no id, and set by
        ''' Create from Klarna's reply; Fetch and Update put it into their paths.
        ''' </summary>
        Private _OrderId As String

        Friend Sub New(connector As Transport.IConnector, orderId As String)
            _Connector = connector
            _OrderId = orderId
        End Sub

        Public Sub Create(data As Models.CheckoutOrderData) Implements ICheckoutOrder.Create
            ' Posts the serialized order and keeps only the order_id of the reply, dropping the
            ' rest, so Fetch is needed to read fields such as HtmlSnippet.
            _OrderId = JsonConvert.DeserializeObject(Of Models.CheckoutOrderData)(_Connector.Send("POST", Path, data.ConvertToJson())).OrderId
        End Sub

        Public Function Fetch() As Models.CheckoutOrderData Implements ICheckoutOrder.Fetch
            ' Escaping keeps the id inside one path segment, even if it holds a slash or other
            ' reserved characters.
            Return JsonConvert.DeserializeObject(Of Models.CheckoutOrderData)(_Connector.Send("GET", Path & "/" & Uri.EscapeDataString(_OrderId), Nothing))
        End Function

        Public Function Update(data As Models.CheckoutOrderData) As Models.CheckoutOrderData Implements ICheckoutOrder.Update
            ' Updates by POST to the order's own path, not to the collection, and returns the
            ' order as Klarna sends it back.
            Return JsonConvert.DeserializeObject(Of Models.CheckoutOrderData)(_Connector.Send("POST", Path & "/" & Uri.EscapeDataString(_OrderId), data.ConvertToJson()))
        End Function
    End Class
End Namespace
