Namespace Handlers.Webshop.Payment.NetsEasyAPI.Payment
    ''' <summary>
    ''' ParsePaymentNotification takes the notification body as text and returns it as a parsed
    ''' object.
    ''' </summary>
    Public Interface IPayment
        Function Create(createPayment As Models.CreatePayment) As Models.CreatePaymentResponse
        Function GetPayment(paymentId As String) As Models.Response.GetPaymentResponse
        Function ParsePaymentNotification(content As String) As Models.Callbacks.CheckoutCompletedNotification
    End Interface
End Namespace
