Imports ActivityPost = QuasaDex.DataTypes.SiteFunctions.Activity.Post

''' <summary>Month calendar (month from ?cm=yyyy-MM, else this month) with each day's activities linking their post
''' pages; weekend columns only with ShowWeekend, previous/next month links with MonthSelect.</summary>
Public Class Calendar01
    Inherits UserControl
    Public Property LanguageId As Integer
    Public Property IsMobile As Boolean
    Public Property ShowWeekend As Boolean
    Public Property MonthSelect As Boolean
    Public Property ActivityList As List(Of ActivityPost)

    Protected Function Calendar() As String
        Dim first As Date
        ' A missing or malformed ?cm= value falls back to the 1st of the current month. The format
        ' has no day part, so a parsed value is also the 1st, for example 2024-03 gives 1 March.
        If Not Date.TryParseExact(Request.QueryString("cm"), "yyyy-MM", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, first) Then first = New Date(Now.Year, Now.Month, 1)
        Dim sb As New Text.StringBuilder
        If MonthSelect Then sb.AppendFormat("<a href=""?cm={0:yyyy-MM}"">&lt;</a> ", first.AddMonths(-1))
        sb.AppendFormat("<span class=""month"">{0:yyyy-MM}</span>", first)
        If MonthSelect Then sb.AppendFormat(" <a href=""?cm={0:yyyy-MM}"">&gt;</a>", first.AddMonths(1))
        sb.Append("<table><tr>")
        ' Steps back to the Monday of the week that holds the 1st. DayOfWeek counts Sunday as 0,
        ' so a Sunday gives (0+6) Mod 7 = 6 days back, a Wednesday (3) gives 2, and a Monday gives
        ' 0.
        Dim day = first.AddDays(-((first.DayOfWeek + 6) Mod 7))
        ' Stops at the 1st of the next month, so the last row ends with the month's last day.
        ' Leading days from the previous month get the class "other".
        Do While day < first.AddMonths(1)
            Dim weekend = day.DayOfWeek = DayOfWeek.Saturday OrElse day.DayOfWeek = DayOfWeek.Sunday
            If ShowWeekend OrElse Not weekend Then
                Dim d = day
                sb.AppendFormat("<td class=""{0}""><span class=""day"">{1}</span>", If(d.Month = first.Month, "day", "other"), d.Day)
                ' An activity appears on every day from its start through its stop, inclusive, and
                ' only date parts are compared. ActivityList must be set.
                For Each p In ActivityList.Where(Function(a) a.DateStart.Date <= d AndAlso a.DateStop.Date >= d)
                    sb.AppendFormat("<a href=""{0}"">{1}</a>", p.UrlLink(IsMobile), HttpUtility.HtmlEncode(p.Title))
                Next
                sb.Append("</td>")
            End If
            day = day.AddDays(1)
            ' Rows break before each Monday whether or not weekend cells were written, so hiding
            ' weekends does not shift the rows.
            If day.DayOfWeek = DayOfWeek.Monday Then sb.Append("</tr><tr>")
        Loop
        Return sb.Append("</tr></table>").ToString
    End Function
End Class
