<%@ Control Language="VB" Inherits="QuasaDexSite.CheckOut01" %>
