<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.Forms01" %>
