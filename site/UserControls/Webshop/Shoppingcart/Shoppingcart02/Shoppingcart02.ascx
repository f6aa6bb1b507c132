<%@ Control Language="VB" Inherits="QuasaDexSite.Shoppingcart" %>
