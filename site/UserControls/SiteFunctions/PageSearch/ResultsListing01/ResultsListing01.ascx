<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.ResultsListing01" %>
