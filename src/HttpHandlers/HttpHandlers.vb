' Two HTTP handlers. CalendarRequests picks a booking feed from the file name in the request URL
' and lets that handler write the response. RssFeed first calls CheckValidNewsBlogId, which fills
' the shared tPageText field with the requested news-blog page and returns the blog id. It then
' streams an RSS 2.0 document of at most ten currently visible posts, reading page title, link and
' language from that field, so the check must run before any writing.
Imports System.Web

Namespace HttpHandlers
    Public Class CalendarRequests : Implements IHttpHandler

        ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
            Get
                ' False makes ASP.NET create a new handler instance for each request rather than
                ' reuse one.
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            ' Keeps the text after the last slash, e.g. "/feeds/Person.ashx?id=1" gives
            ' "Person.ashx?id=1".
            Dim tHandler As String = context.Request.RawUrl.ToString.Substring(context.Request.RawUrl.LastIndexOf("/") + 1)
            ' Cuts at the first dot, so the example gives "Person"; a last segment without a dot
            ' makes IndexOf return -1 and Substring throw.
            tHandler = tHandler.Substring(0, tHandler.IndexOf("."))

            ' Matching ignores case; any other name falls through and the response gets no content
            ' from this handler.
            Select Case tHandler.ToLower
                Case "person"
                    Dim tEvent As New QuasaDex.Handlers.Booking.Person.Person
                    tEvent.CalendarFeed(context)
                Case "place"
                    Dim tEvent As New QuasaDex.Handlers.Booking.Place.Place
                    tEvent.CalendarFeed(context)
                Case "objectprice"
                    Dim tEvent As New QuasaDex.Handlers.Booking.Objects.Objects
                    tEvent.PriceFeed(context)
            End Select
        End Sub
    End Class
    Public Class RssFeed : Implements IHttpHandler

        ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
            Get
                ' Not reusable, so tPageText, which holds per-request state, never carries over
                ' between requests.
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            context.Response.Clear()
            ' Zero stands for every lookup failure, and the cleared response is returned as an
            ' empty 404.
            Dim intNewsBlogId As Integer = CheckValidNewsBlogId(context)
            If intNewsBlogId = 0 Then
                context.Response.StatusCode = 404
                Exit Sub
            End If
            Dim tConfig As New QuasaDex.DataTypes.Settings(True)
            context.Response.ContentType = "application/xml"

            '<?xml version="1.0" encoding="utf-8"?>
            Dim objXmlWriter As New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
            objXmlWriter.WriteStartDocument()
            objXmlWriter.WriteStartElement("rss")
            objXmlWriter.WriteAttributeString("version", "2.0")
            objXmlWriter.WriteAttributeString("xmlns:atom", "http://www.w3.org/2005/Atom")

            objXmlWriter.WriteStartElement("channel")
            ' Uses the page Title when set and falls back to its Name; the site title is appended
            ' either way.
            If tPageText.Title.Length > 0 Then
                objXmlWriter.WriteElementString("title", Functions3DG.Conversion.XmlRemoveIllegalCharacters(tPageText.Title & " - " & tConfig.Title))
            Else
                objXmlWriter.WriteElementString("title", Functions3DG.Conversion.XmlRemoveIllegalCharacters(tPageText.Name & " - " & tConfig.Title))
            End If

            ' The page URL loses its "~" and gains the primary extension, e.g. "~/news" becomes
            ' host + "/news." + extension.
            objXmlWriter.WriteElementString("link", Functions3DG.URL.GetFullHost(True, True) & tPageText.URL.Replace("~", "") & "." & AppInfo.TopLevelExtensionPrimary)
            objXmlWriter.WriteElementString("description", tPageText.MetaDescription)
            objXmlWriter.WriteStartElement("atom:link")
            ' The atom self link points back at the URL that was requested.
            objXmlWriter.WriteAttributeString("href", Functions3DG.URL.GetFullRawURL(False, True))
            objXmlWriter.WriteAttributeString("rel", "self")
            objXmlWriter.WriteAttributeString("type", "application/rss+xml")
            objXmlWriter.WriteEndElement()
            objXmlWriter.WriteElementString("copyright", "Copyright " & Date.Now.Year.ToString & " " & Functions3DG.Conversion.XmlRemoveIllegalCharacters(tConfig.Title))
            ' Tells readers to cache the feed for 60 minutes.
            objXmlWriter.WriteElementString("ttl", "60")
            objXmlWriter.WriteElementString("generator", Functions3DG.Conversion.XmlRemoveIllegalCharacters(AppInfo.GeneratorString))


            Dim intItemCount As Integer = 0
            Dim tFilter As New QuasaDex.DataTypes.SiteFunctions.NewsBlog.NewsBlogPost
            ' A post is listed only if its category is set and matches the page language, it is
            ' active and not hidden, now falls between DateStart and DateStop, and it belongs to
            ' this blog; AndAlso guards the Category null check.
            For Each tPost In tFilter.Posts.FindAll(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = tPageText.Language) And
                                                        n.Active And
                                                        n.Hidden = False And
                                                        n.DateStart <= Date.Now And
                                                        n.DateStop >= Date.Now And
                                                        n.NewsBlogId = intNewsBlogId)
                ' Checked before writing, so the feed holds at most ten items, in list order.
                If intItemCount >= 10 Then Exit For
                objXmlWriter.WriteStartElement("item")
                objXmlWriter.WriteStartElement("title")
                objXmlWriter.WriteCData(Functions3DG.Conversion.XmlRemoveIllegalCharacters(tPost.Title))
                objXmlWriter.WriteEndElement()
                objXmlWriter.WriteElementString("link", Functions3DG.URL.GetFullHost(True, True) & tPost.URLlink(False))
                objXmlWriter.WriteStartElement("description")
                ' The body is cut to 200 characters by ShortenText and written as CDATA.
                objXmlWriter.WriteCData(Functions3DG.Conversion.ShortenText(tPost.Post, 200))
                objXmlWriter.WriteEndElement()
                objXmlWriter.WriteElementString("guid", Functions3DG.URL.GetFullHost(True, True) & tPost.URLlink(False))
                ' "R" gives the RFC 1123 date form RSS expects, after conversion to UTC.
                objXmlWriter.WriteElementString("pubDate", Convert.ToDateTime(tPost.DateStart).ToUniversalTime().ToString("R"))
                objXmlWriter.WriteEndElement()
                intItemCount += 1
            Next

            objXmlWriter.WriteEndElement() 'channel tag

            objXmlWriter.WriteEndElement() 'rss tag
            objXmlWriter.WriteEndDocument()

            ' Closing the writer flushes it and closes the response output stream.
            objXmlWriter.Close()

        End Sub

        ''' <summary>
        ''' Filled by CheckValidNewsBlogId and read by ProcessRequest.
        ''' </summary>
        Private tPageText As New DataTypes.PageText
        Private Function CheckValidNewsBlogId(context As HttpContext) As Integer
            Try
                ' Drops the last four characters, e.g. "~/news.rss" becomes "~/news".
                Dim tPageURL As String = context.Request.AppRelativeCurrentExecutionFilePath.Substring(0, (context.Request.AppRelativeCurrentExecutionFilePath.Length - 4))
                ' When no page matches, Find yields Nothing and the next line throws, which the
                ' Catch turns into 0.
                tPageText = tPageText.PageTexts.Find(Function(n) n.URL = tPageURL And n.PageType = DataTypes.Page.tType.NewsBlog And n.IsMobile = False)
                ' Takes the first blog shown on this page as either its desktop or its mobile
                ' page; none found throws and gives 0.
                Dim intNewsBlogId As Integer = (New DataTypes.SiteFunctions.NewsBlog).NewsBlogList.Find(Function(n) (n.ShowOnPage = tPageText.PageId Or n.ShowOnPageMobile = tPageText.PageId)).NewsBlogId
                If Not (New QuasaDex.DataTypes.SiteFunctions.RSS).RssList.Exists(Function(n) n.NewsBlogId = intNewsBlogId) Then Return 0
                Return intNewsBlogId
            Catch ex As Exception
                Return 0
            End Try
        End Function
    End Class

End Namespace
