<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.GoogleSearch01" %>
<div class="googlesearch">
<input type="text" id="googlesearch-q" <%= If(WatermarkShow, "placeholder=""" & HttpUtility.HtmlAttributeEncode(WatermarkText) & """", "") %>
 onkeydown="if(event.keyCode==13){googleSearch();return false;}" />
<% If ButtonShow Then %><button type="button" onclick="googleSearch()">Search</button><% End If %>
<script type="text/javascript">
function googleSearch(){window.open('https://www.google.com/search?q=' + encodeURIComponent('site:<%= DomainSearch %> ' + document.getElementById('googlesearch-q').value));}
</script>
</div>
