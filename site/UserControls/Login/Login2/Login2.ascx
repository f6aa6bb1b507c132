<%@ Control Language="VB" Inherits="QuasaDexSite.LoginLink" %>
<%@ Register Src="~/UserControls/Login/Login1/Login1.ascx" TagPrefix="q" TagName="Login1" %>
<div class="Login2">
  <a id="<%= PasswordID %>" href="#<%= PasswordID %>Box">Log in</a>
  <div id="<%= PasswordID %>Box"><q:Login1 ID="Box" runat="server" /></div>
</div>
