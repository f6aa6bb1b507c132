<%@ Control Language="VB" Inherits="QuasaDexSite.SiteFunctions2.PostReplyList01" %>
