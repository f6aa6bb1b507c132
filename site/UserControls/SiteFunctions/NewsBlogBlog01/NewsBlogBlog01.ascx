<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.NewsBlogPage" %>
<div class="NewsBlog"><asp:PlaceHolder ID="Menu" runat="server" /><asp:PlaceHolder ID="Posts" runat="server" />
<asp:PlaceHolder ID="CommentsArea" runat="server"><div class="comments"><%= CommentsHtml() %></div><asp:PlaceHolder ID="Form" runat="server" /></asp:PlaceHolder></div>
