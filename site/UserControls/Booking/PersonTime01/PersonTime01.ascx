<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.PersonTime01" %>
