Imports GalleryItem = QuasaDex.DataTypes.SiteFunctions.Gallery

''' <summary>FancyBox gallery: a table of Columns x Rows thumbs linking the full images (rel/class imagegallery);
''' with AllowPage further pages by ?gp=, with Filter category links by ?gc=.</summary>
Public Class FancyBox01
    Inherits UserControl
    Public Property Columns As Integer
    Public Property Rows As Integer
    Public Property AllowPage As Boolean
    Public Property Filter As Boolean
    Public Property Gallery As List(Of GalleryItem)
    Public Property IsMobile As Boolean

    ''' <summary>
    ''' Filters only when Filter is on and ?gc= is numeric; otherwise the whole Gallery is used.
    ''' Table and Pager both read this, so the page count matches the shown set.
    ''' </summary>
    Private ReadOnly Property Shown As List(Of GalleryItem)
        Get
            Dim c = Request.QueryString("gc")
            Return If(Filter AndAlso IsNumeric(c), Gallery.FindAll(Function(g) g.CategoryId = CInt(c)), Gallery)
        End Get
    End Property

    Private ReadOnly Property PageSize As Integer
        Get
            ' A Columns or Rows value of 0 or less counts as 1, so the size is at least 1. For
            ' example, Columns 4 and Rows 0 give 4.
            Return Math.Max(1, Columns) * Math.Max(1, Rows)
        End Get
    End Property

    Private ReadOnly Property PageNo As Integer
        Get
            Dim p = Request.QueryString("gp")
            ' ?gp= is read only with AllowPage. Values below 1 become 1, and a page past the end
            ' yields an empty table.
            Return If(AllowPage AndAlso IsNumeric(p), Math.Max(1, CInt(p)), 1)
        End Get
    End Property

    Protected Function Table() As String
        Dim items = Shown.Skip((PageNo - 1) * PageSize).Take(PageSize).ToList
        Dim sb As New Text.StringBuilder
        For i = 0 To items.Count - 1
            ' Opens a row every Columns cells. With Columns 3, i=0 opens the first row and i=3
            ' closes it and opens the next.
            If i Mod Math.Max(1, Columns) = 0 Then sb.Append(If(i > 0, "</tr>", "") & "<tr>")
            Dim g = items(i)
            ' The link always points to the Normal image, while the shown image is Mobile or
            ' Thumb. Imagetext fills both title and alt.
            sb.AppendFormat("<td><a href=""{0}"" rel=""imagegallery"" class=""imagegallery"" title=""{1}""><img src=""{2}"" alt=""{1}"" /></a></td>",
                            g(GalleryItem.tImageUrl.Normal), HttpUtility.HtmlAttributeEncode(g.Imagetext), g(If(IsMobile, GalleryItem.tImageUrl.Mobile, GalleryItem.tImageUrl.Thumb)))
        Next
        If items.Count > 0 Then sb.Append("</tr>")
        Return sb.ToString
    End Function

    Protected Function Pager() As String
        ' For example, 10 shown items with PageSize 4 give Ceiling(2.5) = 3 pages.
        Dim pages = Math.Ceiling(Shown.Count / PageSize)
        If Not AllowPage OrElse pages < 2 Then Return ""
        Dim sb As New Text.StringBuilder("<div class=""gallery-pager"">")
        For p = 1 To pages
            ' The current page is a plain span. The links keep a numeric gc, so paging stays
            ' inside the chosen category.
            sb.AppendFormat(If(p = PageNo, "<span>{0}</span> ", "<a href=""?gp={0}{1}"">{0}</a> "), p, If(IsNumeric(Request.QueryString("gc")), "&gc=" & Request.QueryString("gc"), ""))
        Next
        Return sb.Append("</div>").ToString
    End Function

    Protected Function Filters() As String
        If Not Filter Then Return ""
        Dim sb As New Text.StringBuilder("<div class=""gallery-filter"">")
        ' Builds one link per distinct positive CategoryId, from the whole Gallery, named after
        ' the group's first item. Items with CategoryId 0 or less get no link.
        For Each c In Gallery.Where(Function(g) g.CategoryId > 0).GroupBy(Function(g) g.CategoryId)
            sb.AppendFormat("<a href=""?gc={0}"">{1}</a> ", c.Key, HttpUtility.HtmlEncode(c.First.CategoryName))
        Next
        Return sb.Append("</div>").ToString
    End Function
End Class
