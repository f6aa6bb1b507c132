<%@ Control Language="VB" Inherits="QuasaDexSite.BonusBox" %>
<div class="WebshopBonus1">Your bonus points: <span class="BonusPoints"><%= MemberBonus %></span></div>
