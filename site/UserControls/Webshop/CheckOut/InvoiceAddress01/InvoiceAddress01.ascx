<%@ Control Language="VB" Inherits="QuasaDexSite.InvoiceAddress01" %>
