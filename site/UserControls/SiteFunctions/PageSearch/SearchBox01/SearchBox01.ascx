<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.PageSearchBox01" %>
