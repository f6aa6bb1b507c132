<%@ Control Language="VB" %>
<script runat="server">
    ' Review form for a logged-in member without an own review: grade and text go to ProductHandler.SaveReview.
    Public Property LanguageId As Integer
    Public Property IsLoggedIn As Boolean
    Public Property IsAllowed As Boolean

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If IsAllowed AndAlso HttpContext.Current.Request.Form("review_text") IsNot Nothing AndAlso Microsoft.VisualBasic.IsNumeric(HttpContext.Current.Request.Form("review_grade")) Then
            Call New QuasaDex.Handlers.Webshop.ProductHandler With {.ProductId = CInt(HttpContext.Current.Request.QueryString("prodid")), .LanguageId = LanguageId}.SaveReview(CDbl(HttpContext.Current.Request.Form("review_grade")), HttpContext.Current.Request.Form("review_text"))
        End If
    End Sub
</script>
<% If IsAllowed Then %><div class="WriteReview"><select name="review_grade"><option>5</option><option>4</option><option>3</option><option>2</option><option>1</option></select>
<textarea name="review_text"></textarea><input type="submit" value="OK" /></div><% End If %>
