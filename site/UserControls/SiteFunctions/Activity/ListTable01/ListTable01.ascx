<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.ListTable01" %>
<table class="ActivityListTable"><%= Rows() %></table>
