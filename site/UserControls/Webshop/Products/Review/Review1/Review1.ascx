<%@ Control Language="VB" %>
<script runat="server">
    ' Product reviews: average grade, the list and the write form (Write1) behind the link "rewiew1".
    Public Property LanguageId As Integer
    Public Property AverageGrade As Double
    Public Property GradersNo As Integer
    Public Property ShowList As Boolean
    Public Property Review As System.Collections.Generic.List(Of QuasaDex.DataTypes.Webshop.ProductReview)
    Public Property WriteReview As UserControl

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If WriteReview IsNot Nothing Then phWrite.Controls.Add(WriteReview)
    End Sub
</script>
<div class="Review"><span class="ReviewGrade"><%= AverageGrade.ToString("0.0") %></span> (<%= GradersNo %>)
<% If ShowList Then %><% For Each r As QuasaDex.DataTypes.Webshop.ProductReview In Review %><div class="ReviewItem"><%= r.Grade %>: <%= HttpUtility.HtmlEncode(r.Review) %></div><% Next %><% End If %>
<a id="rewiew1" href="#writereview">+</a><div id="writereview"><asp:PlaceHolder ID="phWrite" runat="server" /></div></div>
