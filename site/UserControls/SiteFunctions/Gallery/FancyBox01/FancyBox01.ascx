<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.FancyBox01" %>
<div class="gallery"><%= Filters() %><table class="gallery-table"><%= Table() %></table><%= Pager() %></div>
