<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.NewsletterList01" %>
