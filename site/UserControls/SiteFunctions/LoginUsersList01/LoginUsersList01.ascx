<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.LoginUsersList01" %>
