<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.PlaceCancel01" %>
