<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.Editor01" %>
