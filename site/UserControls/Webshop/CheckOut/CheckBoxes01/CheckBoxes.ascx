<%@ Control Language="VB" Inherits="QuasaDexSite.CheckBoxes" %>
