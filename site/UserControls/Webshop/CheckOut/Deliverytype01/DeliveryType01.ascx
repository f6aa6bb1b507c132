<%@ Control Language="VB" Inherits="QuasaDexSite.DeliveryType01" %>
