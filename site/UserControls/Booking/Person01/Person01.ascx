<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.Person01" %>
