<%@ Application Language="VB" %>
<script runat="server">
    ' Under Mono an abort that a redirect requested stays pending on the thread when the code wraps it in another
    ' exception; it would end a later request on that thread. The request that asked for it ends here, so it goes.
    Sub Application_EndRequest(sender As Object, e As EventArgs)
        If (Threading.Thread.CurrentThread.ThreadState And Threading.ThreadState.AbortRequested) <> 0 Then Threading.Thread.ResetAbort()
    End Sub
</script>
