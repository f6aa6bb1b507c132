<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.Contactlist01" %>
