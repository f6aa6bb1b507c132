<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.PersonCheckout01" %>
