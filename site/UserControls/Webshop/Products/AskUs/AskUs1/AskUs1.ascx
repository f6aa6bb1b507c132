<%@ Control Language="VB" %>
<script runat="server">
    ' Ask about the product: name, mail and message go to ProductHandler.SendMail_AskUs; its reply is shown.
    Public Property LanguageId As Integer
    Public Property ProductId As Integer
    Protected Reply As String = ""

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If HttpContext.Current.Request.Form("askus_mail") IsNot Nothing Then
            Call New QuasaDex.Handlers.Webshop.ProductHandler With {.ProductId = ProductId, .LanguageId = LanguageId}.SendMail_AskUs(HttpContext.Current.Request.Form("askus_name"), HttpContext.Current.Request.Form("askus_mail"), HttpContext.Current.Request.Form("askus_message"), Reply)
        End If
    End Sub
</script>
<div id="askus1" class="AskUs"><span class="Reply"><%= Reply %></span><input name="askus_name" /><input name="askus_mail" /><textarea name="askus_message"></textarea><input type="submit" value="OK" /></div>
