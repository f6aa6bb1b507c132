<%@ Control Language="VB" %>
<script runat="server">
    ' Product search form: PerformSearch goes back to the search page with q, c (category), m (manufacturer), p1/p2 (price span), desc, extf and attrib (the extra-field/attribute selects as class=value, joined by |).
    Public Property LanguageId As Integer
    Public Property IsMobile As Boolean
    Public Property CategoryList As System.Collections.Generic.List(Of QuasaDex.Handlers.Webshop.ProductSearch.CategoryItems)
    Public Property Manufacturer As System.Collections.Generic.List(Of String)
    Public Property PriceMin As Double
    Public Property PriceMax As Double
    Public Property ProductSearchformExtendedExtrafields As HtmlControls.HtmlGenericControl
    Public Property ProductSearchformExtendedAttributes As HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ProductSearchformExtendedExtrafields IsNot Nothing Then phExtended.Controls.Add(ProductSearchformExtendedExtrafields)
        If ProductSearchformExtendedAttributes IsNot Nothing Then phExtended.Controls.Add(ProductSearchformExtendedAttributes)
    End Sub
    Protected Function Sel(Name As String, Value As String) As String
        Return If(HttpContext.Current.Request.QueryString(Name) = Value, " selected=""selected""", "")
    End Function
</script>
<div class="SearchForm" id="SearchForm01">
<input type="text" name="q" value="<%= HttpUtility.HtmlAttributeEncode(HttpContext.Current.Request.QueryString("q")) %>" onkeypress="if(CheckEnter(event)==true){PerformSearch();return false;}" />
<select name="c"><option value=""></option><% For Each c As QuasaDex.Handlers.Webshop.ProductSearch.CategoryItems In CategoryList %><option value="<%= c.CategoryId %>"<%= Sel("c", c.CategoryId) %>><%= New String("-"c, c.Indent) & HttpUtility.HtmlEncode(c.Name) %></option><% Next %></select>
<select name="m"><option value=""></option><% For Each m As String In Manufacturer %><option<%= Sel("m", m) %>><%= HttpUtility.HtmlEncode(m) %></option><% Next %></select>
<% If PriceMin > -1 Then %><input name="p1" value="<%= PriceMin %>" /> - <input name="p2" value="<%= PriceMax %>" /><% End If %>
<input type="checkbox" name="desc" value="1" />
<asp:PlaceHolder ID="phExtended" runat="server" />
<input type="button" value="Search" onclick="PerformSearch()" />
</div>
<script type="text/javascript">
function CheckEnter(e) { return (e.which || e.keyCode) == 13; }
function PerformSearch() {
  var f = $('#SearchForm01'), extf = [], attrib = [];
  f.find('select[class^="extf"]').each(function () { if ($(this).val()) extf.push(this.className + '=' + $(this).val()); });
  f.find('select[class^="attr-"]').each(function () { if ($(this).val()) attrib.push(this.className + '=' + $(this).val()); });
  location.href = '?' + f.find('[name=q],[name=c],[name=m],[name=p1],[name=p2],[name=desc]').serialize() + (extf.length ? '&extf=' + encodeURIComponent(extf.join('|')) : '') + (attrib.length ? '&attrib=' + encodeURIComponent(attrib.join('|')) : '');
}
</script>
