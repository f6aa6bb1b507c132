<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.ObjectsCheckout01" %>
