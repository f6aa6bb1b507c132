<%@ Control Language="VB" Inherits="QuasaDexSite.InvoiceAddressShow01" %>
