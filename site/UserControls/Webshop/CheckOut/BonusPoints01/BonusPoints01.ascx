<%@ Control Language="VB" Inherits="QuasaDexSite.BonusPoints01" %>
