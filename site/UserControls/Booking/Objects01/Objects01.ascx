<%@ Control Language="VB" Inherits="QuasaDexSite.BookingControls.Objects01" %>
