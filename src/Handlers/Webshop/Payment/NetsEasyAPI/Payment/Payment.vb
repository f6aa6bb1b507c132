' Payment resource for the Nets Easy /v1/payments endpoint, built on Resource's Post and Get
' helpers and the connector passed in. Create posts a CreatePayment, turns the HTTP status into a
' CreatePaymentResponse and, in a Finally block, always appends the request, response and any
' error to a daily log file under the site's paymentlog folder. GetPayment fetches one payment by
' id and marks it successful only when the returned id matches the requested one.
' ParsePaymentNotification only deserializes a callback body and sends no request.
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Models
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Models.Response
Imports QuasaDex.Handlers.Webshop.Payment.NetsEasyAPI.Transport
Imports Newtonsoft.Json
Imports System
Imports System.Web

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Payment
    Friend Class Payment
        Inherits Resource
        Implements IPayment
        Friend Sub New(connector As Transport.IConnector)
            MyBase.New(connector)
            MyBase.Location = Nothing
        End Sub
        ''' <summary>
        ''' Create posts to this path as it stands; GetPayment appends "/" and the id, giving for
        ''' example "/v1/payments/017f61da981404f4db6b4ff20f05a9b1".
        ''' </summary>
        Friend Overrides ReadOnly Property Path As String
            Get
                Return "/v1/payments"
            End Get
        End Property
        ''' <summary>
        ''' Creates a new Payment based on the Create Payment Object which object is based on Create Payment Body from the API documentation
        ''' https://tech.dibspayment.com/easy/api#create-payment-body
        ''' </summary>
        ''' <param name="createPayment"></param>
        ''' <returns>
        ''' A redirectUrl and the paymentId
        ''' </returns>
        Public Function Create(createPayment As CreatePayment) As CreatePaymentResponse Implements IPayment.Create
            ' Stays empty unless the request throws; its length later decides whether an ERROR
            ' section goes into the log.
            Dim resultLoggText As String = String.Empty
            Dim paymentResponse = New CreatePaymentResponse
            ' Computed before the Try, so Create must run inside an ASP.NET request: if
            ' HttpContext.Current is Nothing, the exception leaves Create before any request is
            ' sent.
            Dim logFolderPath As String = HttpContext.Current.Server.MapPath("~/" & Functions3DG.Files.BaseFolderName & "/paymentlog/")
            Try
                Dim validator = Me.Post(Me.Path, createPayment)

                ' Raw payload and status are stored first, so non-201 answers still show up in the
                ' log and in the returned object.
                paymentResponse.RawResponse = validator.Response.Payload
                paymentResponse.HTTPStatus = validator.Response.Status
                ' Only 201 Created counts as a created payment; any other status never sets
                ' Success here.
                If validator.Response.Status.Equals(Net.HttpStatusCode.Created) Then
                    ' Replaces the whole object, so after a 201 the RawResponse and HTTPStatus
                    ' hold only what deserialization fills in.
                    paymentResponse = validator.Response.APIResponseData(Of CreatePaymentResponse)()
                    ' A 201 without a non-blank PaymentId is still not counted as success.
                    If Not StrinExtensions.IsNullOrWhiteSpace(paymentResponse.PaymentId) Then
                        paymentResponse.Success = True
                    End If
                ElseIf validator.Response.Status.Equals(Net.HttpStatusCode.BadRequest) Then
                    ' The null-conditional leaves Errors as Nothing when the 400 body yields no
                    ' APIValidationError.
                    paymentResponse.Errors = validator.Response.Data(Of APIValidationError)()?.Errors

                End If
            Catch ex As Exception
                ' The exception is not rethrown: it is only logged, and the caller gets
                ' paymentResponse as it stood when the exception occurred.
                resultLoggText = String.Format("Unable Create netseasy payment  {0} {1}", ex.Message, ex.StackTrace)

            Finally


                ' Logging has its own Try, so a failure to write the log cannot replace the
                ' returned result.
                Try

                    If Not IO.Directory.Exists(logFolderPath) Then IO.Directory.CreateDirectory(logFolderPath)

                    Dim SBlog As String = DateTime.Now & vbNewLine
                    SBlog &= "== Nets Easy Checkout Payment Creation =="
                    SBlog &= vbNewLine
                    ' The request is serialized again, indented, only for the log; a Nothing
                    ' request gives an empty section.
                    Dim rawRequest = If(createPayment IsNot Nothing, JsonConvert.SerializeObject(createPayment, Formatting.Indented), String.Empty)
                    SBlog &= "== Create Payment Request =="
                    SBlog &= vbNewLine
                    SBlog &= rawRequest
                    Dim rawResponse = If(paymentResponse IsNot Nothing, JsonConvert.SerializeObject(paymentResponse, Formatting.Indented), String.Empty)

                    SBlog &= "== Create Payment Response =="
                    SBlog &= vbNewLine
                    SBlog &= rawResponse

                    ' The ERROR section appears only when the main Try caught an exception.
                    If resultLoggText.Length > 0 Then
                        SBlog &= "== ERROR =="
                        SBlog &= vbNewLine
                        SBlog = SBlog & resultLoggText & vbNewLine
                    End If
                    SBlog &= "####################################"
                    SBlog &= vbNewLine

                    ' The file name carries the local date as yyyyMMdd, so every call on the same
                    ' day appends to one file.
                    Dim logPathfile As String = logFolderPath & "NetsEasy_PaymentCreation_" & DateTime.Now.ToString("yyyyMMdd") & ".txt"
                    Using fs As IO.FileStream = New IO.FileStream(logPathfile, If(IO.File.Exists(logPathfile), IO.FileMode.Append, IO.FileMode.Create), IO.FileAccess.Write)
                        Using sw As IO.StreamWriter = New IO.StreamWriter(fs)

                            sw.BaseStream.Seek(0, IO.SeekOrigin.End)
                            sw.WriteLine(SBlog)
                            sw.Close()
                        End Using
                    End Using
                Catch ex As Exception
                    Dim SErrorlog As String = DateTime.Now & vbNewLine
                    resultLoggText = String.Format("Unable Create netseasy payment  {0} {1}", ex.Message, ex.StackTrace)
                    If resultLoggText.Length > 0 Then
                        SErrorlog &= "== ERROR =="
                        SErrorlog &= vbNewLine
                        SErrorlog = SErrorlog & resultLoggText & vbNewLine
                    End If
                    ' If the normal log cannot be written, the logging exception goes to a
                    ' separate "_Error" file for the same day.
                    Dim logPathfile As String = logFolderPath & "NetsEasy_PaymentCreation_" & DateTime.Now.ToString("yyyyMMdd") & "_Error.txt"
                    Try
                        Using fs As IO.FileStream = New IO.FileStream(logPathfile, If(IO.File.Exists(logPathfile), IO.FileMode.Append, IO.FileMode.Create), IO.FileAccess.Write)
                            Using sw As IO.StreamWriter = New IO.StreamWriter(fs)

                                sw.BaseStream.Seek(0, IO.SeekOrigin.End)
                                sw.WriteLine(resultLoggText)
                                sw.Close()
                            End Using
                        End Using
                    Catch
                        ' The _Error file could not be written either; the payment response is still returned.
                    End Try
                End Try

            End Try


            Return paymentResponse
        End Function
        ''' <summary>
        ''' Return details about a specific payment. When creating a subscription you will get a subscriptionId,
        ''' which can be used for creating charges with the Payment API Charge method, or by using the Charges API
        ''' directly.
        ''' </summary>
        ''' <param name="paymentId">The id of the payment i.e. 017f61da981404f4db6b4ff20f05a9b1 </param>
        ''' <returns>Payment object</returns>
        Public Overloads Function GetPayment(paymentId As String) As Response.GetPaymentResponse Implements IPayment.GetPayment


            ' The response passes the validator's Status and ContentType checks before
            ' APIResponseData deserializes it into GetPaymentResponse.
            Dim paymentResponse As Response.GetPaymentResponse = Me.Get(String.Concat(Me.Path, "/" & paymentId)) _
                          .Status(Net.HttpStatusCode.OK) _
                          .ContentType("application/json") _
                          .Response.APIResponseData(Of Response.GetPaymentResponse)()
            ' Success requires a payment object whose PaymentId equals the requested id.
            If Not paymentResponse Is Nothing AndAlso Not paymentResponse.Payment Is Nothing AndAlso paymentResponse.Payment.PaymentId = paymentId Then
                'Success
                paymentResponse.Success = True
            ElseIf paymentResponse IsNot Nothing Then
                ' Covers a missing Payment or a different id; if deserialization gave Nothing,
                ' Nothing is returned.
                paymentResponse.Success = False
            End If
            Return paymentResponse
        End Function


        ''' <summary>
        ''' Only deserializes the callback body; no HTTP call is made and no field is checked.
        ''' </summary>
        Public Function ParsePaymentNotification(content As String) As Models.Callbacks.CheckoutCompletedNotification Implements IPayment.ParsePaymentNotification
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Models.Callbacks.CheckoutCompletedNotification)(content)
        End Function
    End Class
End Namespace
