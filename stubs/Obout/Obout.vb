' Stands in for obout's ASP.NET controls (obout_ASPNET_CS, Obout.Ajax.UI.TreeView, OboutInc.SlideMenu,
' OboutInc.Show), not served by NuGet here. Written from the project's callers (MenuHandler.vb,
' MainHandler.vb, SiteFunctions/Controls/Slider.vb, CheckOutHandler_KlarnaAddressChange.vb,
' ProductHandler_Feeds.vb): only the types and members they use, rendered as plain HTML and inline
' script.
Imports System.Web
Imports System.Web.UI

Namespace obout_ASPNET_CS
    ''' <summary>The project only imports this namespace; this type keeps it present.</summary>
    Public NotInheritable Class _Marker
    End Class
End Namespace

Namespace Obout.Ajax.UI.TreeView

    ''' <summary>A tree menu: nested lists of links; a node's children show when it is Expanded
    ''' and are toggled by the +/- before it.</summary>
    Public Class Tree
        Inherits Control
        Public Property CssClass As String = ""
        Public ReadOnly Property RootNodeStyle As New Styles
        Public ReadOnly Property NodeStyle As New Styles
        Public ReadOnly Property Nodes As New List(Of Node)

        Public Class Styles
            Public Property NodeCSS As String = ""
            Public Property HoveredNodeCSS As String = ""
            Public Property SelectedNodeCSS As String = ""
            Public Property SubNodeContainerCSS As String = ""
        End Class

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """ class=""" & HttpUtility.HtmlAttributeEncode(CssClass) & """><ul>")
            RenderNodes(writer, Nodes, True)
            writer.Write("</ul></div>")
        End Sub

        Private Sub RenderNodes(w As HtmlTextWriter, list As List(Of Node), root As Boolean)
            For Each n As Node In list
                Dim css As String = String.Join(" ", {If(root, RootNodeStyle, NodeStyle).NodeCSS, n.CssClass, If(n.Selected, NodeStyle.SelectedNodeCSS, "")}.Where(Function(s) s <> ""))
                Dim hover As String = HttpUtility.HtmlAttributeEncode(NodeStyle.HoveredNodeCSS)
                w.Write("<li class=""" & HttpUtility.HtmlAttributeEncode(css) & """>")
                If n.ChildNodes.Count > 0 Then
                    w.Write("<span class=""ob_t_toggle"" onclick=""var u=this.parentNode.lastChild;u.style.display=u.style.display?'':'none';this.innerHTML=u.style.display?'+':'-';"">" & If(n.Expanded, "-", "+") & "</span>")
                End If
                w.Write("<a" & If(n.NavigateUrl = "", "", " href=""" & HttpUtility.HtmlAttributeEncode(n.NavigateUrl) & """") &
                        If(n.Target = "", "", " target=""" & HttpUtility.HtmlAttributeEncode(n.Target) & """") &
                        If(hover = "", "", " onmouseover=""this.parentNode.classList.add('" & hover & "')"" onmouseout=""this.parentNode.classList.remove('" & hover & "')""") &
                        ">" & n.Text & "</a>")
                If n.ChildNodes.Count > 0 Then
                    w.Write("<ul class=""" & HttpUtility.HtmlAttributeEncode(NodeStyle.SubNodeContainerCSS) & """" & If(n.Expanded, "", " style=""display:none""") & ">")
                    RenderNodes(w, n.ChildNodes, False)
                    w.Write("</ul>")
                End If
                w.Write("</li>")
            Next
        End Sub
    End Class

    Public Class Node
        Public Property Text As String = ""
        Public Property NavigateUrl As String = ""
        Public Property Target As String = ""
        Public Property CssClass As String = ""
        Public Property Expanded As Boolean
        Public Property Selected As Boolean
        Public ReadOnly Property ChildNodes As New List(Of Node)
    End Class

End Namespace

Namespace OboutInc.SlideMenu

    ''' <summary>A two-level menu: each parent with the items added after it by AddChild. The group
    ''' holding SelectedId is open; a click on a closed parent opens its group.</summary>
    Public Class SlideMenu
        Inherits Control
        Public Property CSSMenu As String = ""
        Public Property CSSParent As String = ""
        Public Property CSSParentOver As String = ""
        Public Property CSSParentSelected As String = ""
        Public Property CSSChild As String = ""
        Public Property CSSChildOver As String = ""
        Public Property CSSChildSelected As String = ""
        Public Property SelectedId As String = ""

        ' Each parent ({id, inner HTML, href and other attributes}) with the children added after it.
        Private ReadOnly Parents As New List(Of Tuple(Of String(), List(Of String())))

        ''' <summary>p4 and p5 are never passed by the callers. p6 is a target name ("_blank").</summary>
        Public Sub AddParent(id As String, innerHtml As String, url As String, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As String = "")
            Parents.Add(Tuple.Create(Item(id, innerHtml, url, p6), New List(Of String())))
        End Sub

        Public Sub AddChild(id As String, innerHtml As String, url As String, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As String = "")
            Parents(Parents.Count - 1).Item2.Add(Item(id, innerHtml, url, p6))
        End Sub

        Private Shared Function Item(id As String, innerHtml As String, url As String, p6 As String) As String()
            Dim attrs As String = If(p6 Is Nothing OrElse p6.Trim = "", "", " target=""" & HttpUtility.HtmlAttributeEncode(p6) & """")
            Return {id, innerHtml, " href=""" & HttpUtility.HtmlAttributeEncode(url) & """" & attrs}
        End Function

        Private Shared Function Link(it As String(), css As String, over As String, extra As String) As String
            Return "<li class=""" & HttpUtility.HtmlAttributeEncode(css) & """><a" & it(2) & extra &
                " onmouseover=""this.parentNode.className='" & HttpUtility.HtmlAttributeEncode(over) & "'"" onmouseout=""this.parentNode.className='" & HttpUtility.HtmlAttributeEncode(css) & "'"">" & it(1) & "</a>"
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<ul id=""" & ClientID & """ class=""" & HttpUtility.HtmlAttributeEncode(CSSMenu) & """>")
            For Each p In Parents
                Dim open As Boolean = p.Item1(0) = SelectedId OrElse p.Item2.Exists(Function(c) c(0) = SelectedId)
                writer.Write(Link(p.Item1, If(p.Item1(0) = SelectedId, CSSParentSelected, CSSParent), CSSParentOver,
                    If(p.Item2.Count = 0, "", " onclick=""var u=this.nextSibling;if(u.style.display){u.style.display='';return false;}""")))
                If p.Item2.Count > 0 Then
                    writer.Write("<ul" & If(open, "", " style=""display:none""") & ">")
                    For Each c In p.Item2
                        writer.Write(Link(c, If(c(0) = SelectedId, CSSChildSelected, CSSChild), CSSChildOver, "") & "</li>")
                    Next
                    writer.Write("</ul>")
                End If
                writer.Write("</li>")
            Next
            writer.Write("</ul>")
        End Sub
    End Class

End Namespace

Namespace OboutInc.Show

    ''' <summary>A slide show: the panels lie on top of each other and one shows at a time; they
    ''' change every TimeBetweenPanels ms (ShowType 0) and through the changer (ManualChanger), with
    ''' no effect (TransitionType 0), fading (1) or scrolling (2, 3 quick) in ScrollDirection
    ''' (0 left, 1 right, 2 up, 3 down). Speeds and times are in milliseconds.</summary>
    Public Class Show
        Inherits Control
        Public Property TransitionType As Integer
        Public Property FadingSpeed As Integer = 500
        Public Property ScrollingSpeed As Integer = 500
        Public Property ScrollDirection As Integer
        Public Property TimeBetweenPanels As Integer = 4000
        Public Property Width As String = ""
        Public Property Height As String = ""
        Public Property ShowType As Integer
        Public Property ManualChanger As Boolean
        Public Property StyleFolder As String = ""
        Public ReadOnly Property Changer As New ChangerSettings

        ''' <summary>ArrowType: 0 both arrows before the numbers, 1 both after, 2 one on each side.
        ''' Type: 0 arrows, 1 numbers, 2 both. Position: 0 top, 1 bottom, 2 left, 3 right.
        ''' HorizontalAlign: 0 left, 1 right, 2 center. Width/Height in px (0 = auto).</summary>
        Public Class ChangerSettings
            Public Property ArrowType As Integer
            Public Property [Type] As Integer
            Public Property Position As Integer
            Public Property HorizontalAlign As Integer
            Public Property Width As Integer
            Public Property Height As Integer
            Public Property AllowAbsolutePosition As Boolean
        End Class

        Public Sub AddPanel(panel As Panel)
            Controls.Add(panel)
        End Sub

        Private Shared Function Size(v As String) As String
            Return If(IsNumeric(v), v & "px", v)
        End Function

        Private Function ChangerHtml() As String
            Dim c As ChangerSettings = Changer
            Dim prev As String = "<a href=""#"" class=""ob_show_prev"">&lt;</a>", [next] As String = "<a href=""#"" class=""ob_show_next"">&gt;</a>"
            Dim nums As String = ""
            If c.Type <> 0 Then
                For i As Integer = 1 To Controls.Count
                    nums &= "<a href=""#"" class=""ob_show_num" & If(i = 1, " ob_show_num_on", "") & """>" & i & "</a>"
                Next
            End If
            If c.Type <> 1 Then
                nums = If(c.ArrowType = 0, prev & [next] & nums, If(c.ArrowType = 1, nums & prev & [next], prev & nums & [next]))
            End If
            Dim css As String = "text-align:" & {"left", "right", "center"}(Math.Min(Math.Max(c.HorizontalAlign, 0), 2)) & ";" &
                If(c.Width > 0, "width:" & c.Width & "px;", "") & If(c.Height > 0, "height:" & c.Height & "px;", "")
            If c.AllowAbsolutePosition Then css &= "position:absolute;z-index:2;" & {"top:0;left:0;right:0", "bottom:0;left:0;right:0", "left:0;top:0;bottom:0", "right:0;top:0;bottom:0"}(Math.Min(Math.Max(c.Position, 0), 3))
            Return "<div class=""ob_show_changer"" style=""" & css & """>" & nums & "</div>"
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim sideways As Boolean = Changer.Position >= 2, first As Boolean = Changer.Position = 0 OrElse Changer.Position = 2
            Dim chg As String = If(ManualChanger, ChangerHtml(), "")
            If StyleFolder <> "" Then writer.Write("<link rel=""stylesheet"" href=""" & HttpUtility.HtmlAttributeEncode(StyleFolder.TrimEnd("/"c)) & "/style.css"" />")
            writer.Write("<div id=""" & ClientID & """ class=""ob_show"" style=""position:relative;display:flex;flex-direction:" & If(sideways, "row", "column") &
                If(Width = "", "", ";width:" & Size(Width)) & If(Height = "", "", ";height:" & Size(Height)) & """>")
            If first Then writer.Write(chg)
            writer.Write("<div id=""" & ClientID & "_p"" class=""ob_show_panels"" style=""position:relative;overflow:hidden;flex:1"">")
            For i As Integer = 0 To Controls.Count - 1
                writer.Write("<div class=""ob_show_panel"" style=""position:absolute;left:0;top:0;width:100%;height:100%" & If(i = 0, "", ";display:none") & """>")
                Controls(i).RenderControl(writer)
                writer.Write("</div>")
            Next
            writer.Write("</div>")
            If Not first Then writer.Write(chg)
            writer.Write("</div><script>(function(s,t,sp,d,auto,wait){var p=document.getElementById(s.id+'_p').children,n=p.length,c=0,q=s.getElementsByTagName('a'),X=[[1,0],[-1,0],[0,1],[0,-1]][d]||[1,0];" &
                "function pos(e,f){e.style.transform='translate('+X[0]*f*100+'%,'+X[1]*f*100+'%)';}" &
                "function go(i,b){i=(i+n)%n;if(n<2||i==c)return false;var o=p[c],e=p[i],f=b?-1:1,nums=s.getElementsByClassName('ob_show_num');c=i;" &
                "for(var j=0;j<nums.length;j++)nums[j].className=j==i?'ob_show_num ob_show_num_on':'ob_show_num';" &
                "if(t==0){o.style.display='none';e.style.display='';return false;}" &
                "e.style.transition=o.style.transition='none';if(t==1)e.style.opacity=0;else pos(e,f);e.style.display='';e.offsetWidth;" &
                "e.style.transition=o.style.transition=(t==1?'opacity ':'transform ')+sp+'ms';if(t==1){e.style.opacity=1;o.style.opacity=0;}else{pos(e,0);pos(o,-f);}" &
                "setTimeout(function(){if(p[c]!=o)o.style.display='none';},sp);return false;}" &
                "for(var k=0;k<q.length;k++)(function(a){if(a.className=='ob_show_prev')a.onclick=function(){return go(c-1,1);};else if(a.className=='ob_show_next')a.onclick=function(){return go(c+1);};" &
                "else if(a.className.indexOf('ob_show_num')==0)a.onclick=function(){return go(+a.innerHTML-1,+a.innerHTML-1<c);};})(q[k]);" &
                "if(auto)setInterval(function(){go(c+1);},wait);})(document.getElementById('" & ClientID & "')," & TransitionType & "," &
                If(TransitionType = 1, FadingSpeed, If(TransitionType = 3, ScrollingSpeed \ 4, ScrollingSpeed)) & "," & ScrollDirection & "," &
                If(ShowType = 0, "true", "false") & "," & Math.Max(TimeBetweenPanels, 100) & ");</script>")
        End Sub
    End Class

    ''' <summary>One panel of a Show; its children are the panel's content.</summary>
    Public Class Panel
        Inherits Control
    End Class

End Namespace
