<%@ Control Language="VB" Inherits="QuasaDexSite.WishlistBox" %>
<ul class="WebshopWishlist1">
  <asp:Repeater ID="Products" runat="server" OnItemCommand="DoRemove"><ItemTemplate>
  <li><a href="<%# Eval("Url") %>"><%# Eval("Name") %></a>
    <asp:LinkButton runat="server" Text="Remove" CommandArgument='<%# Eval("ProductId") %>' /></li>
  </ItemTemplate></asp:Repeater>
</ul>
