<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.Calendar01" %>
<div class="ActivityCalendar"><%= Calendar() %></div>
