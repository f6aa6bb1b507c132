<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.PlaceCheckout01" %>
