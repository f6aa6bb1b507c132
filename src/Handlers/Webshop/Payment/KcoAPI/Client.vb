Namespace Handlers.Webshop.Payment.KcoAPI

    ''' <summary>
    ''' Entry point to the Klarna Checkout v3 REST API. Every resource it hands out shares its connector.
    ''' </summary>
    Public Class Client

        ''' <summary>
        ''' Live and test base addresses (appSettings KlarnaCheckout.BaseUrl and KlarnaCheckout.TestBaseUrl).
        ''' </summary>
        Public Shared ReadOnly Property EuBaseUrl As Uri
            Get
                Return New Uri(Global.System.Configuration.ConfigurationManager.AppSettings("KlarnaCheckout.BaseUrl"))
            End Get
        End Property

        Public Shared ReadOnly Property EuTestBaseUrl As Uri
            Get
                Return New Uri(Global.System.Configuration.ConfigurationManager.AppSettings("KlarnaCheckout.TestBaseUrl"))
            End Get
        End Property

        Private ReadOnly _Connector As Transport.IConnector

        Public Sub New(connector As Transport.IConnector)
            _Connector = connector
        End Sub

        ''' <summary>
        ''' A checkout order not yet created at Klarna; Create gives it its id.
        ''' </summary>
        Public Function NewCheckoutOrder() As Checkout.ICheckoutOrder
            Return New Checkout.CheckoutOrder(_Connector, Nothing)
        End Function

        Public Function NewCheckoutOrder(orderId As String) As Checkout.ICheckoutOrder
            Return New Checkout.CheckoutOrder(_Connector, orderId)
        End Function

        Public Function NewOrder(orderId As String) As OrderManagement.IOrder
            Return New OrderManagement.Order(_Connector, orderId)
        End Function

    End Class

End Namespace
