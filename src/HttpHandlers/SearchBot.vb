' Answers search-engine requests for sitemap.xml and robots.txt, and ProcessRequest picks the
' method from the last segment of the requested URL. Each method first looks for a physical file
' of the same name in the site root and sends it unchanged if found, building content only when no
' such file exists. The generated sitemap lists site pages, and for non-mobile hosts also webshop
' categories and products. The host's mobile flag, held in isMobile, decides which pages appear
' and whether mobile markup is added.
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml

Namespace HttpHandlers
    Public Class SearchBOT : Implements IHttpHandler

        ''' <summary>
        ''' Per-instance cache behind isMobile. Because IsReusable returns False, each request gets
        ''' a new instance, so a True value never carries over to a request for another host.
        ''' </summary>
        Private _isMobile As Boolean = False
        Private ReadOnly Property isMobile As Boolean
            Get
                ' Only a True result is kept, so while False each read repeats the domain lookup.
                ' Find returns Nothing when no domain matches, and such a host counts as not
                ' mobile.
                If Not _isMobile Then _isMobile = If(New DataTypes.Site.Domains().dnl.Find(Function(n As QuasaDex.DataTypes.Site.Domains) n.Domain = Functions3DG.URL.GetFullHost(False, False))?.Mobile, False)
                Return _isMobile
            End Get
        End Property

        ''' <summary>
        ''' Writes the sitemap straight into the response. The no-cache headers, Expires 0 and
        ''' SetNoStore tell clients and proxies not to keep a copy.
        ''' </summary>
        Private Sub Sitemap(context As HttpContext)
            context.Response.Clear()
            context.Response.AddHeader("Cache-Control", "no-cache")
            context.Response.Expires = 0
            context.Response.Cache.SetNoStore()
            context.Response.AddHeader("Pragma", "no-cache")

            context.Response.ContentType = "application/xml"

            ' A sitemap.xml file in the site root takes precedence over the generated one and is
            ' sent verbatim.
            If File.Exists(context.Server.MapPath("~/sitemap.xml")) Then
                context.Response.Write(File.ReadAllText(context.Server.MapPath("~/sitemap.xml")))
                Exit Sub
            End If

            Dim writer As XmlTextWriter = Nothing
            ' The writer sends UTF-8 XML to the output stream as it is built, instead of first
            ' building it as a string.
            writer = New XmlTextWriter(context.Response.OutputStream, Encoding.UTF8)
            writer.WriteStartDocument()
            writer.WriteStartElement("urlset")
            writer.WriteAttributeString("xmlns", "http://www.sitemaps.org/schemas/sitemap/0.9")
            ' The extra namespace is declared only for mobile hosts, matching the mobile:mobile
            ' element that each url entry gets below.
            If isMobile Then writer.WriteAttributeString("xmlns:mobile", "http://www.google.com/schemas/sitemap-mobile/1.0")

            ' Only pages whose mobile flag equals the host's are listed. Both link page types are
            ' excluded.
            For Each p As DataTypes.Page In New DataTypes.Page().Pages.FindAll(Function(n As DataTypes.Page) n.IsMobile = Me.isMobile And n.TypeID <> DataTypes.Page.tType.LinkExternal And n.TypeID <> DataTypes.Page.tType.LinkInternal)
                ' A page yields one url entry for each of its texts with a non-empty Name.
                For Each pt In p.PageTexts.FindAll(Function(n) n.Name.Length > 0)
                    writer.WriteStartElement("url")
                    ' The tilde is stripped first. A URL that then starts with http is treated as
                    ' absolute and used unchanged. Otherwise the full host is prefixed, and the
                    ' primary extension is appended unless the URL already ends with it. For
                    ' example, with extension ext, ~/about becomes host/about.ext, and ~/about.ext
                    ' stays host/about.ext.
                    writer.WriteElementString("loc", If(pt.URL.Replace("~", "").StartsWith("http"), pt.URL.Replace("~", ""), Functions3DG.URL.GetFullHost(True, True) & pt.URL.Replace("~", "") & If(Not pt.URL.EndsWith("." & AppInfo.TopLevelExtensionPrimary), "." & AppInfo.TopLevelExtensionPrimary, "")))
                    ' The format yyyy-MM-ddTHH:mmzzz gives time to the minute followed by the
                    ' local UTC offset, as in T14:05+01:00.
                    writer.WriteElementString("lastmod", p.DateChange.ToString("yyyy-MM-ddTHH:mmzzz"))
                    If Me.isMobile Then writer.WriteElementString("mobile:mobile", "")
                    writer.WriteEndElement()
                Next
            Next

            ' Shop entries are added only for non-mobile hosts where the webshop site function is
            ' allowed.
            If Not Me.isMobile AndAlso New DataTypes.Settings.SiteFunctions(False).IsFunctionAllowed(SiteFunctionType.Webshop) Then
                For Each c In New DataTypes.Webshop.Category().Categories
                    For Each ct In c.CategoryTexts.FindAll(Function(n) n.Name.Length > 0)
                        ' Category entries carry no lastmod.
                        writer.WriteStartElement("url")
                        writer.WriteElementString("loc", If(ct.URL.Replace("~", "").StartsWith("http"), ct.URL.Replace("~", ""), Functions3DG.URL.GetFullHost(True, True) & ct.URL.Replace("~", "") & If(Not ct.URL.EndsWith("." & AppInfo.TopLevelExtensionPrimary), "." & AppInfo.TopLevelExtensionPrimary, "")))
                        writer.WriteEndElement()
                    Next
                Next
                Dim products As List(Of DataTypes.Webshop.Product) = (New DataTypes.Webshop.Product())(False)
                ' With 4500 or more products, the whole product block is skipped rather than cut
                ' short. Categories are still listed.
                If products.Count < 4500 Then
                    For Each p In products
                        For Each pt In p.ProductTexts.FindAll(Function(n) n.Name.Length > 0)
                            writer.WriteStartElement("url")
                            writer.WriteElementString("loc", If(pt.URL.Replace("~", "").StartsWith("http"), pt.URL.Replace("~", ""), Functions3DG.URL.GetFullHost(True, True) & pt.URL.Replace("~", "") & If(Not pt.URL.EndsWith("." & AppInfo.TopLevelExtensionPrimary), "." & AppInfo.TopLevelExtensionPrimary, "")))
                            ' Products use DateOut as their lastmod, not a change date.
                            writer.WriteElementString("lastmod", p.DateOut.ToString("yyyy-MM-ddTHH:mmzzz"))
                            writer.WriteEndElement()
                        Next
                    Next
                End If
                products = Nothing

            End If

            ' Closes urlset and the document. Close then flushes whatever the writer still buffers
            ' into the response.
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
        End Sub

        ''' <summary>
        ''' Serves robots.txt from disk when present, otherwise a default written line by line.
        ''' </summary>
        Private Sub Robots(context As HttpContext)
            context.Response.Clear()
            context.Response.ContentType = "text/plain"

            If File.Exists(context.Server.MapPath("~/robots.txt")) Then
                context.Response.Write(File.ReadAllText(context.Server.MapPath("~/robots.txt")))
                Exit Sub
            End If

            ' An empty Disallow allows crawling of everything. The Sitemap line points to
            ' sitemap.xml on the current host, which this same handler answers.
            context.Response.Write("User-agent: *" & vbNewLine)
            context.Response.Write("Disallow: " & vbNewLine)
            context.Response.Write(vbNewLine)
            context.Response.Write("Sitemap: " & Functions3DG.URL.GetFullHost(True, True) & "/sitemap.xml")
        End Sub

        ''' <summary>
        ''' You will need to configure this handler in the Web.config file of your 
        ''' web and register it with IIS before being able to use it. For more information
        ''' see the following link: http://go.microsoft.com/?linkid=8101007
        ''' </summary>
        ''' <value>
        ''' <c>true</c> if [is reusable]; otherwise, <c>false</c>.
        ''' </value>
        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                ' False makes the runtime create a new handler per request, which also limits the
                ' _isMobile cache to one request.
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            ' The segment after the last slash is lowercased, so /Sitemap.XML still matches.
            ' RawUrl keeps any query string, so /sitemap.xml?x=1 yields sitemap.xml?x=1, matches
            ' no case, and the response stays empty.
            Select Case context.Request.RawUrl.ToString.Substring(context.Request.RawUrl.LastIndexOf("/") + 1).ToLower
                Case "sitemap.xml" : Sitemap(context)
                Case "robots.txt" : Robots(context)
            End Select
        End Sub

    End Class
End Namespace
