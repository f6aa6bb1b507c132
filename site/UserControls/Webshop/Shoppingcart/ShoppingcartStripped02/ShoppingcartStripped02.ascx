<%@ Control Language="VB" Inherits="QuasaDexSite.ShoppingcartStripped" %>
