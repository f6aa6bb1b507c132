<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.Page01" %>
<div class="ActivityPage"><h1><%= HttpUtility.HtmlEncode(Activity.Title) %></h1>
<div class="ActivityPageDate"><%= Functions3DG.Dates.DateDisplay(Activity.DateStart, DateDisplay) %> - <%= Functions3DG.Dates.DateDisplay(Activity.DateStop, DateDisplay) %></div>
<% If Category Then %><div class="ActivityPageCategory"><%= HttpUtility.HtmlEncode(Activity.Category.Name) %></div><% End If %>
<div class="ActivityPageText"><asp:PlaceHolder ID="Body" runat="server" /></div></div>
