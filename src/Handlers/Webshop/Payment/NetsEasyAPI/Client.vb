Namespace Handlers.Webshop.Payment.NetsEasyAPI

    ''' <summary>
    ''' Entry point to the Nets Easy API. The client holds one connector, and every payment it
    ''' creates shares that connector.
    ''' </summary>
    Public Class Client


        ''' <summary>
        ''' The Base URL is to point you towards the Nets Production and Test systems
        ''' (appSettings NetsEasy.BaseUrl and NetsEasy.TestBaseUrl).
        ''' </summary>

        Public Shared ReadOnly Property APIBaseUrl As Uri
            Get
                Return New Uri(Global.System.Configuration.ConfigurationManager.AppSettings("NetsEasy.BaseUrl"))
            End Get
        End Property

        Public Shared ReadOnly Property TestAPIBaseUrl As Uri
            Get
                Return New Uri(Global.System.Configuration.ConfigurationManager.AppSettings("NetsEasy.TestBaseUrl"))
            End Get
        End Property

        ''' <summary>
        ''' The Payment Redirect URL is the base for the URL resulting from the Payment Object – ie the Payment Window itself.
        ''' </summary>

        Public Shared ReadOnly Property PaymentRedirectUrl As Uri
            Get
                Return New Uri("https://easyshop.nets.eu/checkout?paymentId=")
            End Get
        End Property

        ''' <summary>
        ''' Both redirect properties return the same address, so choosing test or production makes
        ''' no difference here.
        ''' </summary>
        Public Shared ReadOnly Property TestPaymentRedirectUrl As Uri
            Get
                Return New Uri("https://easyshop.nets.eu/checkout?paymentId=")
            End Get
        End Property

        Public Sub New(connector As Transport.IConnector)
            Me.Connector = connector
        End Sub

        ''' <summary>
        ''' Parameter names are kept as they stand. The factory builds the connector from the keys
        ''' and the base URL.
        ''' </summary>
        Public Sub New(merchantId As String, seceretKey As String, checkoutKey As String, baseUrl As Uri)
            Me.Connector = Transport.ConnectorFactory.Create(merchantId, seceretKey, checkoutKey, baseUrl)
        End Sub

        Private m_Connector As Transport.IConnector

        Public Property Connector As Transport.IConnector
            Get
                Return m_Connector
            End Get
            Private Set(value As Transport.IConnector)
                m_Connector = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a new Payment on each call, bound to this client's connector.
        ''' </summary>
        Public Function NewPayment() As Payment.IPayment
            Return New Payment.Payment(Me.Connector)
        End Function

    End Class

End Namespace
