Imports System.IO
Imports System.Net
Imports System.Text

Namespace Handlers.Webshop.Payment.KcoAPI.Transport
    Public Class ConnectorFactory
        ''' <summary>
        ''' A connector that authenticates with HTTP Basic (merchant id : shared secret).
        ''' </summary>
        Public Shared Function Create(merchantId As String, sharedSecret As String, baseUrl As Uri) As IConnector
            ' Callers only see IConnector, never the private Connector type.
            Return New Connector(merchantId, sharedSecret, baseUrl)
        End Function

        Private Class Connector
            Implements IConnector

            Private ReadOnly _Authorization As String
            Private ReadOnly _BaseUrl As String

            Public Sub New(merchantId As String, sharedSecret As String, baseUrl As Uri)
                ' The Basic header is built once per connector. For example, "m" and "s" are
                ' joined to "m:s" and encoded as "bTpz".
                _Authorization = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(merchantId & ":" & sharedSecret))
                ' The trailing slash is trimmed because every path starts with "/". Without the
                ' trim, the joined address would contain "//".
                _BaseUrl = baseUrl.ToString.TrimEnd("/"c)
            End Sub

            Public Function Send(method As String, path As String, payload As String) As String Implements IConnector.Send
                Dim request = CType(WebRequest.Create(_BaseUrl & path), HttpWebRequest)
                request.Method = method
                request.Accept = "application/json"
                request.Headers(HttpRequestHeader.Authorization) = _Authorization
                ' Only a Nothing payload skips the body. The body is written before GetResponse,
                ' because the request cannot be changed after that.
                If payload IsNot Nothing Then
                    Dim body = Encoding.UTF8.GetBytes(payload)
                    request.ContentType = "application/json"
                    request.ContentLength = body.Length
                    Using s = request.GetRequestStream()
                        s.Write(body, 0, body.Length)
                    End Using
                End If
                ' GetResponse throws WebException for a non-2xx status, so only success replies
                ' are read here. The Using blocks close the response after the read.
                Using response = request.GetResponse()
                    Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        Return reader.ReadToEnd()
                    End Using
                End Using
            End Function
        End Class
    End Class
End Namespace
