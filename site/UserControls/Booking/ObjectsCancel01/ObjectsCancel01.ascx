<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.ObjectsCancel01" %>
