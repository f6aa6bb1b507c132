<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.MailSender01" %>
<div class="mailsender">
<p><%= InfoText %></p>
<label>Your name <asp:TextBox ID="FromNameBox" runat="server" /></label>
<label>Your mail <asp:TextBox ID="FromMailBox" runat="server" /></label>
<label>To name <asp:TextBox ID="ToNameBox" runat="server" /></label>
<label>To mail <asp:TextBox ID="ToMailBox" runat="server" /></label>
<asp:TextBox ID="MessageBox" runat="server" TextMode="MultiLine" />
<asp:Button ID="SendButton" runat="server" Text="Send" />
<asp:Label ID="ReplyLabel" runat="server" CssClass="mailsender-reply" />
</div>
