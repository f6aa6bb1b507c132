<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.PostMain01" %>
