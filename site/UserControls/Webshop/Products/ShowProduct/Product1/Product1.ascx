<%@ Control Language="VB" Inherits="QuasaDexSite.Shop.Product1" %>
