Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Linq

Namespace Handlers.SiteFunctions.Controls
  ''' <summary>
  ''' The [rss;id=..;posts=..] text tag: reads the feed at the ReadUrl of the tbl_RSS entry RssId
  ''' and lists its latest Posts items (all items when Posts is 0).
  ''' </summary>
  Public Class RssReader
    Private _GlobalData As DataTypes.GlobalData = Nothing

    Public Property LanguageId As Integer
    Public Property IsMobile As Boolean = False
    Public Property RssId As Integer = 0
    Public Property Posts As Integer = 0

    Public WriteOnly Property GlobalData() As DataTypes.GlobalData
      Set(ByVal value As DataTypes.GlobalData)
        _GlobalData = value
      End Set
    End Property

    ReadOnly Property RssControl As Control
      Get
        Try
          ' Find returns Nothing when no tbl_RSS entry has this RssId. That includes the default 0
          ' unless an entry uses 0.
          Dim tRss As DataTypes.SiteFunctions.RSS = (New DataTypes.SiteFunctions.RSS).RssList.Find(Function(n) n.RssId = RssId)
          ' A missing entry shows a message instead of throwing, so the rest of the page still
          ' renders.
          If tRss Is Nothing Then Return New Label With {.Text = "Error! RSS not found!"}
          ' A ReadUrl without host is read from this site.
          Dim feed As XDocument = XDocument.Load(New Uri(HttpContext.Current.Request.Url, tRss.ReadUrl).AbsoluteUri)
          ' Descendants matches "item" elements at any depth, but only ones without a namespace,
          ' as in RSS 2.0 feeds.
          Dim items = feed.Descendants("item")
          ' Take keeps document order, so Posts 3 on a ten-item feed lists the first three. Zero
          ' or a negative Posts lists every item.
          If Posts > 0 Then items = items.Take(Posts)
          Dim html As New Text.StringBuilder("<div class=""rss"">")
          For Each item As XElement In items
            ' CStr of a missing element gives Nothing, which AppendFormat writes as empty text. An
            ' item without link or title still produces its markup. All feed text is HTML-encoded.
            html.AppendFormat("<div class=""rss-item""><a href=""{0}"">{1}</a>", HttpUtility.HtmlAttributeEncode(CStr(item.Element("link"))), HttpUtility.HtmlEncode(CStr(item.Element("title"))))
            If item.Element("pubDate") IsNot Nothing Then html.AppendFormat("<div class=""rss-date"">{0}</div>", HttpUtility.HtmlEncode(CStr(item.Element("pubDate"))))
            html.AppendFormat("<div class=""rss-description"">{0}</div></div>", HttpUtility.HtmlEncode(CStr(item.Element("description"))))
          Next
          Return New Literal With {.Text = html.Append("</div>").ToString}
        Catch ex As Exception
          ' Load and parse failures for the feed are rethrown with this property's name prepended.
          Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.RssReader.RssControl) " & ex.Message, ex)
        End Try
      End Get
    End Property
  End Class
End Namespace
