<%@ Control Language="VB" Inherits="QuasaDexSite.DeliveryAddressShow01" %>
