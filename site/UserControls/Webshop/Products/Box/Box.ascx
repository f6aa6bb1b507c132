<%@ Control Language="VB" Inherits="QuasaDexSite.Shop.ProductList" %>
