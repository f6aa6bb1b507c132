<%@ Control Language="VB" Inherits="QuasaDexSite.DeliveryTypeShow01" %>
