<%@ Control Language="VB" Inherits="QuasaDexSite.CampainCode01" %>
