<%@ Control Language="VB" %>
<script runat="server">
    ' Search box (tag |productsearch|): goes to URL?q=...[&qString]; autosuggest lists names from productsearch.system.xml; a clicked name is searched for.
    Public Property LanguageId As Integer
    Public Property IsMobile As Boolean
    Public Property ButtonShow As Boolean
    Public Property WatermarkShow As Boolean
    Public Property WatermarkText As String = ""
    Public Property Autosuggest As Boolean
    Public Property URL As String = ""
    Public Property qString As String = ""
    Protected ReadOnly Property Go As String
        Get
            Return String.Format("location.href='{0}?q='+encodeURIComponent($('#SearchBox01q').val()){1}", URL, If(qString.Length > 0, "+'&" & qString & "'", ""))
        End Get
    End Property
</script>
<span class="SearchBox"><input type="text" id="SearchBox01q" <%= If(WatermarkShow, "placeholder=""" & HttpUtility.HtmlAttributeEncode(WatermarkText) & """", "") %> onkeydown="if(event.keyCode==13){<%= Go %>;return false;}"
<% If Autosuggest Then %> onkeyup="if(this.value.length>2)$.get('/productsearch.system.xml',{q:this.value,lang:<%= LanguageId %>},function(d){$('#SearchBox01s').html($(d).find('name').map(function(){return '<div>'+$(this).text()+'</div>';}).get().join(''));})"<% End If %> />
<% If ButtonShow Then %><input type="button" value="Search" onclick="<%= Go %>" /><% End If %><span id="SearchBox01s" onclick="if(event.target!=this){$('#SearchBox01q').val($(event.target).text());<%= Go %>;}"></span></span>
