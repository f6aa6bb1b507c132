<%@ Control Language="VB" %>
<script runat="server">
    ' Back-in-stock notice: name, mail and phone go to ProductHandler.SendMail_InterestNotification; its reply is shown.
    Public Property LanguageId As Integer
    Public Property ProductId As Integer
    Protected Reply As String = ""

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If HttpContext.Current.Request.Form("interest_mail") IsNot Nothing Then
            Call New QuasaDex.Handlers.Webshop.ProductHandler With {.ProductId = ProductId, .LanguageId = LanguageId}.SendMail_InterestNotification(HttpContext.Current.Request.Form("interest_name"), HttpContext.Current.Request.Form("interest_mail"), HttpContext.Current.Request.Form("interest_phone"), Reply)
        End If
    End Sub
</script>
<div id="interestnotification1" class="Interest"><span class="Reply"><%= Reply %></span><input name="interest_name" /><input name="interest_mail" /><input name="interest_phone" /><input type="submit" value="OK" /></div>
