' Stands in for the payment providers' servers (their hosted payment windows and APIs), which can't be
' reached here. Written from the project's callers: each provider's file answers the calls the shop and
' its client libraries make, from what they send. As a billing stand-in it leaves every payment unpaid or
' declined, unless a test's own call approves it: POST /control/approve with the form field key=<the
' provider's payment reference>.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text

Module Program
    ''' <summary>Payment references a test has approved.</summary>
    Public ReadOnly Approved As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Each provider's handler, by the first segment of the path.</summary>
    ReadOnly Routes As New Dictionary(Of String, Action(Of HttpListenerContext, String))(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        Routes("control") = AddressOf Control
        Routes("dibs") = AddressOf Dibs.Window
        Routes("payson") = AddressOf PaysonLegacy.Handle
        Routes("paypal") = AddressOf PayPal.Handle
        Routes("handelsbanken") = AddressOf Handelsbanken.Handle
        Routes("klarnakpm") = AddressOf KlarnaKpm.Handle
        Routes("klarnaco") = AddressOf KlarnaCheckout.Handle
        Routes("klarnapayments") = AddressOf KlarnaPayments.Handle
        Routes("paysonco2") = AddressOf PaysonCheckout2.Handle
        Routes("netseasy") = AddressOf NetsEasy.Handle
        Dim prefix = If(Environment.GetEnvironmentVariable("PAYMENTS_LISTEN"), "http://127.0.0.1:8090/")
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("listening on " & prefix)
        Do
            Dim ctx = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
        Loop
    End Sub

    Sub Handle(ctx As HttpListenerContext)
        Try
            Dim parts = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c, 2)
            Dim route As Action(Of HttpListenerContext, String) = Nothing
            If Routes.TryGetValue(parts(0), route) Then
                route(ctx, If(parts.Length > 1, parts(1), ""))
            Else
                Reply(ctx, "unknown path", 404)
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
            Try : Reply(ctx, ex.Message, 500) : Catch : End Try
        End Try
    End Sub

    ''' <summary>POST /control/approve with key=...: the provider treats that payment as paid.</summary>
    Sub Control(ctx As HttpListenerContext, rest As String)
        Approved(Form(ctx)("key")) = True
        Reply(ctx, "OK")
    End Sub

    ''' <summary>The request's body as text.</summary>
    Function Body(ctx As HttpListenerContext) As String
        Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>The request's form-encoded body (or query when there is no body) as name/value pairs.</summary>
    Function Form(ctx As HttpListenerContext) As Specialized.NameValueCollection
        Dim text = If(ctx.Request.HasEntityBody, Body(ctx), ctx.Request.Url.Query.TrimStart("?"c))
        Return Web.HttpUtility.ParseQueryString(text)
    End Function

    Sub Reply(ctx As HttpListenerContext, text As String, Optional status As Integer = 200, Optional contentType As String = "text/plain; charset=utf-8")
        Dim bytes = Encoding.UTF8.GetBytes(text)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Module
