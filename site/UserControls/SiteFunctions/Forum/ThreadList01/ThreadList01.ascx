<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.ThreadList01" %>
