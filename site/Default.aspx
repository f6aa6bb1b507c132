<%@ Page Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.DefaultPage" %>
