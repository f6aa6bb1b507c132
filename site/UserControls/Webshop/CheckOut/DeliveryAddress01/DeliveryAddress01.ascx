<%@ Control Language="VB" Inherits="QuasaDexSite.DeliveryAddress01" %>
