<%@ Control Language="VB" %>
<script runat="server">
    ' Currency choice (tag |currencyselector|): a pick (?currency=XXX) goes to CurrencySelector.SetSelected, which sets the cookie and reloads.
    Public Property CurrencyList As System.Collections.Generic.List(Of QuasaDex.DataTypes.Webshop.Currency)
    Public Property CurrencySelected As String
    Public Property LanguageId As Integer

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim c As String = HttpContext.Current.Request.QueryString("currency")
        If c IsNot Nothing AndAlso c <> CurrencySelected AndAlso CurrencyList.Exists(Function(n) n.CurrencyShort = c) Then
            Call New QuasaDex.Handlers.Webshop.Controls.CurrencySelector With {.LanguageId = LanguageId}.SetSelected(c)
        End If
    End Sub
</script>
<select class="CurrencySelect" onchange="location.href='?currency='+this.value"><% For Each c As QuasaDex.DataTypes.Webshop.Currency In CurrencyList %><option<%= If(c.CurrencyShort = CurrencySelected, " selected=""selected""", "") %>><%= c.CurrencyShort %></option><% Next %></select>
