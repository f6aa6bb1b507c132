' Stands in for Instagram's public profile feed (GET https://www.instagram.com/<username>/?__a=1), which can't be
' reached here. Written from the project's caller (Handlers/SiteFunctions/Controls/Instagram.vb, instagram.system.htm):
' it answers a user's profile JSON built from the asked username and the posts a test has added for that user
' (POST /<username>/ with form fields caption and display_url); a user nobody posted for has no posts.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text.Json
Imports System.Text.Json.Nodes

Module Program
    ReadOnly Posts As New ConcurrentDictionary(Of String, JsonArray)(StringComparer.OrdinalIgnoreCase)

    Sub Main()
        Dim prefix = If(Environment.GetEnvironmentVariable("INSTAGRAM_LISTEN"), "http://127.0.0.1:8095/")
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
        Dim user = WebUtility.UrlDecode(ctx.Request.Url.AbsolutePath.Trim("/"c))
        Dim edges = Posts.GetOrAdd(user, Function(k) New JsonArray)
        Dim status = 200, answer As String
        If user = "" OrElse user.Contains("/") Then
            status = 404 : answer = "{}"
        ElseIf ctx.Request.HttpMethod = "POST" Then
            Dim form = Web.HttpUtility.ParseQueryString(New StreamReader(ctx.Request.InputStream).ReadToEnd())
            SyncLock edges
                edges.Add(New JsonObject From {{"node", New JsonObject From {{"id", $"{user}_{edges.Count + 1}"}, {"display_url", form("display_url")},
                    {"edge_media_to_caption", New JsonObject From {{"edges", New JsonArray(New JsonObject From {{"node", New JsonObject From {{"text", form("caption")}}}})}}}}}})
            End SyncLock
            answer = "{""status"":""ok""}"
        ElseIf ctx.Request.QueryString("__a") <> "1" Then
            status = 404 : answer = "{}"
        Else
            SyncLock edges
                answer = New JsonObject From {{"graphql", New JsonObject From {{"user", New JsonObject From {{"username", user},
                    {"edge_owner_to_timeline_media", New JsonObject From {{"count", edges.Count}, {"edges", edges.DeepClone}}}}}}}}.ToJsonString
            End SyncLock
        End If
        Dim bytes = Text.Encoding.UTF8.GetBytes(answer)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Module
