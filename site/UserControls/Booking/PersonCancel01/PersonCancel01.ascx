<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.PersonCancel01" %>
