Imports ActivityPost = QuasaDex.DataTypes.SiteFunctions.Activity.Post

''' <summary>Activity list as a table: start, stop, title linking the post page, and the category when ShowCategory.</summary>
Public Class ListTable01
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property IsMobile As Boolean
    Public Property ShowCategory As Boolean
    Public Property ActivityList As List(Of ActivityPost)

    Protected Function Rows() As String
        Return String.Concat(ActivityList.Select(Function(p) String.Format("<tr><td>{0:g}</td><td>{1:g}</td><td><a href=""{2}"">{3}</a></td>{4}</tr>",
            p.DateStart, p.DateStop, p.UrlLink(IsMobile), HttpUtility.HtmlEncode(p.Title), If(ShowCategory, "<td>" & HttpUtility.HtmlEncode(p.Category.Name) & "</td>", ""))))
    End Function
End Class
