<%@ Control Language="VB" Inherits="QuasaDexSite.LoginBox" %>
<div class="Login1">
  <asp:Literal ID="Info" runat="server" />
  <asp:Panel ID="LoginForm" runat="server" DefaultButton="LoginButton">
    <label>User name <asp:TextBox ID="UserName" runat="server" /></label>
    <label>Password <asp:TextBox ID="Password" runat="server" TextMode="Password" /></label>
    <asp:Button ID="LoginButton" runat="server" Text="Log in" OnClick="DoLogin" />
  </asp:Panel>
  <asp:Label ID="Message" runat="server" CssClass="LoginMessage" />
  <asp:HyperLink ID="Register" runat="server" Text="Register" />
  <a id="<%= PasswordID %>" href="#<%= PasswordID %>Box">Forgotten password?</a>
  <asp:Panel ID="Forgot" runat="server" DefaultButton="SendButton"><div id="<%= PasswordID %>Box">
    <label>Mail <asp:TextBox ID="ForgotMail" runat="server" /></label>
    <asp:Button ID="SendButton" runat="server" Text="Send my login" OnClick="DoSendLogin" />
  </div></asp:Panel>
</div>
