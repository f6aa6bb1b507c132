<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.Subscribe01" %>
