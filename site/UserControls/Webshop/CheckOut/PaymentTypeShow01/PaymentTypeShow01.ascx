<%@ Control Language="VB" Inherits="QuasaDexSite.PaymentTypeShow01" %>
