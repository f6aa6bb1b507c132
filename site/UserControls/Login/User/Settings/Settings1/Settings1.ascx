<%@ Control Language="VB" Inherits="QuasaDexSite.MemberSettings" %>
<div class="Settings1">
  <asp:Label ID="Message" runat="server" CssClass="SettingsMessage" />
  <asp:Panel ID="Form" runat="server" DefaultButton="SaveButton">
    <label>User name <asp:TextBox ID="UserName" runat="server" /></label> <span id="UsernameCheck"></span>
    <label>Password <asp:TextBox ID="Password" runat="server" TextMode="Password" /></label>
    <label>First name <asp:TextBox ID="FirstName" runat="server" /></label>
    <label>Last name <asp:TextBox ID="LastName" runat="server" /></label>
    <label>Company <asp:TextBox ID="Company" runat="server" /></label>
    <label>Address <asp:TextBox ID="PostAdress1" runat="server" /></label>
    <label>Zip code <asp:TextBox ID="PostZip" runat="server" /></label>
    <label>City <asp:TextBox ID="PostCity" runat="server" /></label>
    <label>Phone <asp:TextBox ID="PhoneNo" runat="server" /></label>
    <label>Mail <asp:TextBox ID="Mail" runat="server" /></label>
    <asp:Panel ID="TermsBox" runat="server" Visible="false">
      <a id="LinkRegistrationterms" href="#Registrationterms">Registration terms</a>
      <div id="Registrationterms"><asp:PlaceHolder ID="Terms" runat="server" /></div>
      <label><asp:CheckBox ID="TermsAccepted" runat="server" /> I accept the terms</label>
    </asp:Panel>
    <asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="DoSave" />
  </asp:Panel>
  <script type="text/javascript">
    if (window.jQuery) $('#<%= UserName.ClientID %>').blur(function () {
      $.post('/username-check.system.xml', { username: this.value }, function (x) {
        $('#UsernameCheck').text($(x).find('available').text() == 'true' ? '' : 'The user name is taken.');
      });
    });
  </script>
</div>
