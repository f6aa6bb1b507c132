<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.Comments01" %>
<div class="ActivityComments"><div class="comments"><%= CommentsHtml() %></div><asp:PlaceHolder ID="Form" runat="server" /></div>
