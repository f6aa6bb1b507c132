Imports System.IO
Imports System.Net
Imports System.Text

Namespace Handlers.Webshop.Payment.NetsEasyAPI.Transport
    Public Class ConnectorFactory
        ''' <summary>
        ''' The checkout key belongs to the browser checkout script; server calls authorize with the secret key.
        ''' </summary>
        Public Shared Function Create(merchantId As String, secretKey As String, checkoutKey As String, baseUrl As Uri) As IConnector
            ' Only the secret key and base address reach the connector. merchantId and checkoutKey
            ' are accepted but not stored.
            Return New Connector(secretKey, baseUrl)
        End Function

        Private Class Connector
            Implements IConnector

            Private ReadOnly _SecretKey As String
            Private ReadOnly _BaseUrl As String

            Public Sub New(secretKey As String, baseUrl As Uri)
                _SecretKey = secretKey
                ' The trailing slash is trimmed so that joining it with a url that starts with "/"
                ' does not give "//".
                _BaseUrl = baseUrl.ToString.TrimEnd("/"c)
            End Sub

            Public Function CreateRequest(url As String, method As HttpMethod, payload As String) As HttpWebRequest Implements IConnector.CreateRequest
                Dim request = CType(WebRequest.Create(_BaseUrl & url), HttpWebRequest)
                ' The enum name is upper-cased into the HTTP verb. For example, Patch becomes
                ' "PATCH" and [Get] becomes "GET".
                request.Method = method.ToString.ToUpperInvariant
                request.Accept = "application/json"
                ' The secret key goes into Authorization exactly as given, with no scheme prefix.
                request.Headers(HttpRequestHeader.Authorization) = _SecretKey
                Return request
            End Function

            ''' <summary>
            ''' The request must come from CreateRequest and must not have been sent yet. The body
            ''' is written before GetResponse.
            ''' </summary>
            Public Function Send(request As HttpWebRequest, payload As String) As ConnectorResponse Implements IConnector.Send
                ' Nothing and "" both mean no body. No content length is set and no stream is
                ' opened.
                If Not String.IsNullOrEmpty(payload) Then
                    Dim body = Encoding.UTF8.GetBytes(payload)
                    ' The length is set before the request stream is opened, because it cannot be
                    ' changed once writing starts.
                    request.ContentLength = body.Length
                    Using s = request.GetRequestStream()
                        s.Write(body, 0, body.Length)
                    End Using
                End If
                Dim response As HttpWebResponse
                Try
                    response = CType(request.GetResponse(), HttpWebResponse)
                Catch ex As WebException When ex.Response IsNot Nothing
                    response = CType(ex.Response, HttpWebResponse)
                End Try
                Using response
                    Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        ' The status and content type are kept so ResponseValidator can check them
                        ' later. The whole body is read as UTF-8.
                        Return New ConnectorResponse With {.Status = response.StatusCode, .ContentType = response.ContentType, .Payload = reader.ReadToEnd()}
                    End Using
                End Using
            End Function
        End Class
    End Class
End Namespace
