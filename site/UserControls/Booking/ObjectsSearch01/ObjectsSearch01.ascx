<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.ObjectsSearch01" %>
