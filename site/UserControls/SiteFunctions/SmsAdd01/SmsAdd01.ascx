<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.SmsAdd01" %>
