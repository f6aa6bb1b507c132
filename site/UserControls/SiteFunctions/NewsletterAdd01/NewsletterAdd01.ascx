<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.NewsletterAdd01" %>
