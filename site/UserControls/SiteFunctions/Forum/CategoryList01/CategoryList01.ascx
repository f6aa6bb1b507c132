<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.CategoryList01" %>
