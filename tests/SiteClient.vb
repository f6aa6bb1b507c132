Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net

''' <summary>
''' Talks to the site that ./run started: HTTP requests without following redirects, rows written
''' through the SQL Server stand-in, cache keys marked changed so the site reloads them, sent mail read
''' from the pickup folder.
''' </summary>
Public Module SiteClient
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("QUASADEX_URL"), "http://127.0.0.1:8080")
    Public ReadOnly MailFolder As String = "/tmp/quasadex-run/mail"
    Const Server As String = "Data Source=127.0.0.1,1433;User ID=sa;Password=quasadex;Initial Catalog="
    Public ReadOnly SiteDb As String = Server & "quasadex_site"
    Public ReadOnly AdminDb As String = Server & "quasadex_admin"

    Public Class Reply
        Public Status As Integer
        Public Location As String
        Public Body As String
        Public Cookies As CookieCollection
    End Class

    ''' <summary>GET (or POST when Form is given) of a path on the site, or of any address.</summary>
    Public Function Request(Path As String, Optional Form As String = Nothing, Optional Host As String = Nothing,
                            Optional Cookies As CookieContainer = Nothing, Optional UserAgent As String = Nothing) As Reply
        Dim req = DirectCast(WebRequest.Create(New Uri(New Uri(BaseUrl), Path)), HttpWebRequest)
        req.AllowAutoRedirect = False
        req.Timeout = 180000
        req.CookieContainer = If(Cookies, New CookieContainer)
        If Host IsNot Nothing Then req.Host = Host
        If UserAgent IsNot Nothing Then req.UserAgent = UserAgent
        If Form IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = Text.Encoding.UTF8.GetBytes(Form)
            Using s = req.GetRequestStream() : s.Write(bytes, 0, bytes.Length) : End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = DirectCast(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = DirectCast(ex.Response, HttpWebResponse)
        End Try
        Dim result As New Reply With {.Status = CInt(resp.StatusCode), .Location = resp.Headers("Location"), .Cookies = resp.Cookies}
        Using r As New StreamReader(resp.GetResponseStream())
            result.Body = r.ReadToEnd()
        End Using
        resp.Close()
        Return result
    End Function

    ''' <summary>Runs SQL with @p0, @p1, ... parameters; returns the first column of the first row.</summary>
    Public Function Sql(Db As String, Text As String, ParamArray Values() As Object) As Object
        Using c As New SqlConnection(Db), cmd As New SqlCommand(Text, c)
            For i = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Marks cache keys changed; the site drops them on its next check (at most once a second).</summary>
    Public Sub Changed(ParamArray Keys() As String)
        For Each k In Keys
            Sql(SiteDb, "SELECT spCacheChange_Save(@p0)", k)
        Next
        Threading.Thread.Sleep(2100)
    End Sub

    ''' <summary>A name no other test uses.</summary>
    Public Function Unique(Prefix As String) As String
        Return Prefix & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function
End Module
