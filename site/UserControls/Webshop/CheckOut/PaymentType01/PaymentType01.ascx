<%@ Control Language="VB" Inherits="QuasaDexSite.PaymentType01" %>
