<%@ Control Language="VB" Inherits="QuasaDexSite.MemberOrders" %>
<table class="WebshopOrder1">
  <tr><th>Order</th><th>Date</th><th>Total</th><th></th></tr>
  <asp:Repeater ID="Orders" runat="server"><ItemTemplate>
  <tr><td><%# Eval("OrderNo") %></td><td><%# Eval("OrderDate", "{0:yyyy-MM-dd}") %></td><td><%# Eval("PriceTotal") + Eval("VatTotal") %> <%# Eval("Currency") %></td>
    <td><a id="LinkOrder" href="/order.system.htm?o=<%# Eval("OrderGuid") %>&amp;s=1">Show</a></td></tr>
  </ItemTemplate></asp:Repeater>
</table>
