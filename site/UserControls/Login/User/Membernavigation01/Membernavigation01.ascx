<%@ Control Language="VB" Inherits="QuasaDexSite.MemberNavigation" %>
<ul class="Membernavigation01">
  <li><asp:HyperLink ID="Settings" runat="server" Text="My settings" /></li>
  <li><asp:HyperLink ID="Booking" runat="server" Text="My bookings" /></li>
  <li><asp:HyperLink ID="Order" runat="server" Text="My orders" /></li>
  <li><asp:HyperLink ID="Wishlist" runat="server" Text="My wishlist" /></li>
  <li><asp:HyperLink ID="Bonus" runat="server" Text="My bonus points" /></li>
  <li><asp:LinkButton ID="LogOutButton" runat="server" Text="Log out" OnClick="DoLogOut" /></li>
</ul>
